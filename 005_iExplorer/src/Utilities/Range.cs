namespace iExplorer.Utilities
{
    /// <summary>
    /// A span of characters of a message's text: where it starts and how long it is.
    /// </summary>
    public struct Range
    {
        public Range(long location, long length)
        {
            Location = location;
            Length = length;
        }

        public long Location { get; }
        public long Length { get; }
        public long End => Location + Length;

        /// <summary>
        /// Whether the two spans share a character; an empty span meets the span that starts at
        /// its place.
        /// </summary>
        public bool Intersects(Range other)
        {
            if (Length == 0 || other.Length == 0)
                return Location == other.Location;
            return Location < other.End && other.Location < End;
        }
    }
}
