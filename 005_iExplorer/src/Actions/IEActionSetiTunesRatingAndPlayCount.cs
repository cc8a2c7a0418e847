/*
 * Writes a device track's play count and rating onto its matching iTunes track. The iTunes track
 * is looked up through MPiTunesUtilities.GetInternaliTunesTrack rather than read from the track.
 * Unlike the metadata action, it writes both values without checking any settings or for positive
 * values. It returns false when no iTunes track is found or an exception occurs.
 */
using System;

using iExplorer.Utilities;
using iTunesLib;

namespace iExplorer.Actions
{
    class IEActionSetiTunesRatingAndPlayCount : IEAction
    {
        private readonly IEFSIMediaTrack _srcTrack;

        public IEActionSetiTunesRatingAndPlayCount(IEFSIMediaTrack sourceTrack) : base(IEAction.IEActionType.iTunesTrackSetRatingAndPlayCount, null)
        {
            _srcTrack = sourceTrack;
        }

        public override void StartAction()
        {
            this.Start();
        }

        #region Display
        public override string BusyStatusMessage
        {
            get
            {
                var msg = string.Format("Setting rating & play count for {0}...", _srcTrack.Title);
                return msg;
            }
        }

        public override string DisplayPathTextBlock
        {
            get
            {
                if (!b_isFinished)
                {
                    return string.Format("Setting rating & play count for '{0}'...", _srcTrack.DisplayName);
                }
                else
                {
                    return string.Format("Setting rating & play count for '{0}'...", _srcTrack.DisplayName);
                }
            }
        }
        #endregion


        public bool Start()
        {
            bool success = false;

            try
            {
                IITTrack internaliTunesTrack = MPiTunesUtilities.GetInternaliTunesTrack(_srcTrack.Track);
                if (internaliTunesTrack == null) return false;

                var mptrack = _srcTrack.Track;
                // Written even when it is zero, so a zero count on the device resets the count in
                // iTunes.
                internaliTunesTrack.PlayedCount = (int)mptrack.playCount;

                // Same conversion as the metadata action: above 5 means a 0 to 100 scale. For
                // example, 100 becomes 5 and is written as 100, and 0 is written as 0.
                int rating = (int)mptrack.rating;
                if (rating > 5)
                    rating = (rating / 20);
                internaliTunesTrack.Rating = 20 * rating;

                success = true;
            }
            catch (Exception e)
            {
                Console.WriteLine("Error.  Couldn't apply rating & play count to track.  " + e.ToString());
            }

            return success;
        }
    }
}
