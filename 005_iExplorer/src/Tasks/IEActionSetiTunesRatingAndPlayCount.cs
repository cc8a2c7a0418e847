/*
 * Pushes a device track's play count and rating onto its iTunes track as a queued task, and writes
 * both values unconditionally. If StartAction throws, the continuation marks the device track as a
 * failed iTunes import with a metadata error and stores the exception.
 */
using System;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows;
using System.Xml.Serialization;
using System.ComponentModel;
using System.Windows.Controls;
using iExplorer.Controls;
using iTunesLib;
using MahApps.Metro.Controls.Dialogs;

namespace iExplorer.Tasks
{
    public class IEActionSetiTunesRatingAndPlayCount : IETask
    {
        public IEFSIMediaTrack SrcTrack { get; }

        public IEActionSetiTunesRatingAndPlayCount(IEFSIMediaTrack sourceTrack) : base(null, IETaskStack.QueueItunesImport)
        {
            SrcTrack = sourceTrack;
            Task = new Task(StartAction);
            Task.ContinueWith(t =>
            {
                SrcTrack.Track.transferError = MPMediaTrackTransferErrorType.MetadataError;
                SrcTrack.Track.status = MPMediaTrackStatus.FailediTunesImport;
                SrcTrack.Track.TransferException = t.Exception;
            }, TaskContinuationOptions.OnlyOnFaulted);
        }

        public override string Description => $"Setting rating & play count for {SrcTrack.Title}...";

     
        public void StartAction()
        {
            var itunesTrack = SrcTrack.Track.FetchItunesTrack();
            if ( itunesTrack == null )
            {
                throw new Exception("unable to fetch iTunes track");
            }

            var t = SrcTrack.Track;
            itunesTrack.PlayedCount = (int)t.playCount;
            // Values above 5 are reduced with integer division, and then every rating is
            // multiplied by 20: 3 gives 60, 80 gives 80 and 70 gives 60.
            var temp = (int)t.rating;
            if ( temp > 5 )
            {
                temp = temp / 20;
            }
            itunesTrack.Rating = 20 * temp;

        }

    }
}
