namespace iExplorer
{
    /// <summary>
    ///  states: id, fmt, bytes, offset, extra_length, sub_rect.w, sub_rect.h, sub_rect.x, sub_rect.y
    /// </summary>
    public class MPMediaArtworkInfo
    {
        /// <summary>
        /// Field order follows the summary list; length and offset correspond to its bytes and
        /// offset.
        /// </summary>
        public long cache_id;
        public long format_id;
        public ulong length;
        public ulong offset;
        public uint extra_length;
        public uint sub_rect_width;
        public uint sub_rect_height;
        public uint sub_rect_origin_x;
        public uint sub_rect_origin_y;
    }
}
