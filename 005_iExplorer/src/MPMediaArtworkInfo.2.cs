namespace iExplorer {
    /// <summary>
    /// Provides a data structure to hold cached artwork information
    /// </summary>
    class MPMediaArtworkInfo {
        // Instance varaibles

        internal long cache_id;
        /// <summary>
        /// The sub_rect fields give a rectangle inside the cached image, by origin and size.
        /// </summary>
        internal long format_id;
        internal ulong length;
        internal ulong offset;
        internal uint extra_length;
        internal uint sub_rect_width;
        internal uint sub_rect_height;
        internal uint sub_rect_origin_x;
        internal uint sub_rect_origin_y;
    }
}
