namespace iExplorer.Lib
{
    /// <summary>
    /// A class that a keyed archive can be decoded into: Coder makes it and hands it the coder of
    /// its archived object.
    /// </summary>
    internal interface ICoding
    {
        void Populate(Coder coder);
    }

    /// <summary>
    /// An archived NSRange: a start and a length.
    /// </summary>
    internal struct NSRange
    {
        public int Location { get; set; }
        public int Length { get; set; }
    }
}
