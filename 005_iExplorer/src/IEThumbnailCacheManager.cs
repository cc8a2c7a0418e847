/*
 * Makes thumbnails in the background. Items are added to a shared static queue, and up to three
 * tasks drain it, running each item's CreateThumbnail inside an IETask and waiting for it to
 * finish. Adding an item marks it Loading and starts a worker in the first slot that is empty or
 * finished. KillQueue swaps in an empty queue and resets the pending items to Unknown so they can
 * be queued again. Setting AppIsRunning to false stops each worker at its next loop check.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using iExplorer.Tasks;

namespace iExplorer
{
    class IEThumbnailCacheManager
    {
        public static IEThumbnailCacheManager SharedInstance { get; } = new IEThumbnailCacheManager();

        static ConcurrentQueue<FileSystemItem> Queue { get; set; } = new ConcurrentQueue<FileSystemItem>();

        private Task worker, worker2, worker3;
        public bool AppIsRunning = true;
        private const int MAX_QUEUE_SIZE = 40;

        IEThumbnailCacheManager()
        {
        }

        private void processQueue()
        {
            FileSystemItem fsi = null;

            // The Queue property is read on every pass, so after KillQueue a worker drains the new
            // queue instead.
            while (Queue.TryDequeue(out fsi) && AppIsRunning)
            {
                IETask.StartNewAndWait("reading " + fsi.DisplayName, fsi.CreateThumbnail);
            }
        }

        public static void KillQueue()
        {
            var x = Queue.ToList();
            Queue = new ConcurrentQueue<FileSystemItem>();

            x.ForEach(a => a.SpecialIconStatus = IESpecialIconStatus.Unknown);
        }

        private void AddFSIToQueueInternal(FileSystemItem fsi)
        {
            // Only items whose icon is Unknown, Loading or Error are taken; Loaded and
            // NotAvailable items are left alone.
            if (fsi.SpecialIconStatus.In(IESpecialIconStatus.Unknown, IESpecialIconStatus.Loading, IESpecialIconStatus.Error))
            {
                fsi.SpecialIconStatus = IESpecialIconStatus.Loading;

                if (!Queue.Contains(fsi))
                {
                    Queue.Enqueue(fsi);

                    // Caps the queue at 40 items, so adding a 41st drops the oldest one.
                    if (Queue.Count > MAX_QUEUE_SIZE)
                    {
                        FileSystemItem removal = null;
                        Queue.TryDequeue(out removal);
                    }

                    if (worker == null || worker.Status.In(TaskStatus.Canceled, TaskStatus.RanToCompletion, TaskStatus.Faulted))
                        worker = Task.Factory.StartNew(processQueue);
                    else if (worker2 == null || worker2.Status.In(TaskStatus.Canceled, TaskStatus.RanToCompletion, TaskStatus.Faulted))
                        worker2 = Task.Factory.StartNew(processQueue);
                    else if (worker3 == null || worker3.Status.In(TaskStatus.Canceled, TaskStatus.RanToCompletion, TaskStatus.Faulted))
                        worker3 = Task.Factory.StartNew(processQueue);
                }
            }
        }

        public static void AddFSIToQueue(FileSystemItem fsi)
        {
            SharedInstance.AddFSIToQueueInternal(fsi);
        }
    }
}
