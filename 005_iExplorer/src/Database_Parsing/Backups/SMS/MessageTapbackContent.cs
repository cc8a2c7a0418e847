using System.Windows.Media;

namespace iExplorer.Database_Parsing.Backups.SMS
{
    /// <summary>
    /// The small picture a tapback shows on its message (path data in a 24-unit box) and its colour.
    /// </summary>
    public static class MessageTapbackContent
    {
        public static string PathData(TapbackKind kind)
        {
            switch (kind)
            {
                case TapbackKind.Love:
                    return "M12,21 L10.5,19.6 C5.4,15 2,11.9 2,8.1 C2,5 4.4,2.6 7.5,2.6 C9.2,2.6 10.9,3.4 12,4.7 C13.1,3.4 14.8,2.6 16.5,2.6 C19.6,2.6 22,5 22,8.1 C22,11.9 18.6,15 13.5,19.6 Z";
                case TapbackKind.Like:
                    return "M2,21 H6 V9 H2 Z M22,10 C22,8.9 21.1,8 20,8 H13.7 L14.6,3.4 L14.6,3.1 C14.6,2.7 14.4,2.3 14.2,2 L13.1,1 L6.6,7.6 C6.2,7.9 6,8.4 6,9 V19 C6,20.1 6.9,21 8,21 H17 C17.8,21 18.5,20.5 18.8,19.8 L21.8,12.7 C21.9,12.5 22,12.2 22,12 Z";
                case TapbackKind.Dislike:
                    return "M22,3 H18 V15 H22 Z M2,14 C2,15.1 2.9,16 4,16 H10.3 L9.4,20.6 L9.4,20.9 C9.4,21.3 9.6,21.7 9.8,22 L10.9,23 L17.4,16.4 C17.8,16.1 18,15.6 18,15 V5 C18,3.9 17.1,3 16,3 H7 C6.2,3 5.5,3.5 5.2,4.2 L2.2,11.3 C2.1,11.5 2,11.8 2,12 Z";
                case TapbackKind.Laugh:
                    return "M12,2 A10,10 0 1 0 12.01,2 Z M7,14 H17 C16.2,16.4 14.3,18 12,18 C9.7,18 7.8,16.4 7,14 Z";
                case TapbackKind.Emphasize:
                    return "M7,3 H10 L9.3,15 H7.7 Z M14,3 H17 L16.3,15 H14.7 Z M7,18 H10 V21 H7 Z M14,18 H17 V21 H14 Z";
                case TapbackKind.Question:
                    return "M11,18 H13 V21 H11 Z M12,3 C9.2,3 7,5.2 7,8 H9 C9,6.3 10.3,5 12,5 C13.7,5 15,6.3 15,8 C15,10.5 11,10.5 11,15 H13 C13,11.8 17,11.5 17,8 C17,5.2 14.8,3 12,3 Z";
                default:
                    return null;
            }
        }

        /// <summary>
        /// A heart is red; the others are white on the sender's own tapbacks and blue-grey on
        /// another's.
        /// </summary>
        public static SolidColorBrush Fill(TapbackKind kind, bool isFromMe)
        {
            if (kind == TapbackKind.Love) return new SolidColorBrush(Color.FromRgb(0xFF, 0x3B, 0x30));
            return new SolidColorBrush(isFromMe ? Colors.White : Color.FromRgb(0x8E, 0x8E, 0x93));
        }
    }
}
