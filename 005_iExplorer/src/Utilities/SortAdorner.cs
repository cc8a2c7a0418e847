using System.ComponentModel;
using System.Windows.Documents;
using System.Windows.Media;

namespace iExplorer.Utilities
{
    /// <summary>
    /// Sort adorner for listview column headers
    /// </summary>
    public class SortAdorner : Adorner
    {
        /// <summary>
        /// Get sorting direction.
        /// </summary>
        public ListSortDirection Direction { get; private set; }

        /// <summary>
        /// Create sorting adorner instance.
        /// </summary>
        /// <param name="element"></param>
        /// <param name="dir"></param>
        public SortAdorner(System.Windows.UIElement element, ListSortDirection dir) : base(element)
        {
            // Direction is fixed for the adorner's lifetime, so a new sort direction needs a new
            // adorner.
            this.Direction = dir;
        }

        /// <summary>
        /// Both arrows are 10 wide and 5 high, which the offsets in OnRender rely on.
        /// </summary>
        private static readonly Geometry _AscGeometry = Geometry.Parse("M 0,5 L 10,5 L 5,0 Z");
        private static readonly Geometry _DescGeometry = Geometry.Parse("M 0,0 L 10,0 L 5,5 Z");

        /// <summary>
        /// When overridden in a derived class, participates in rendering operations that are directed by the layout system.
        /// The rendering instructions for this element are not used directly when this method is invoked, and are
        /// instead preserved for later asynchronous use by layout and drawing.
        /// </summary>
        /// <param name="drawingContext"></param>
        override protected void OnRender(DrawingContext drawingContext)
        {
            base.OnRender(drawingContext);

            // Columns narrower than 20 get no arrow, since one placed 15 from the right edge would
            // crowd the header text.
            if (AdornedElement.RenderSize.Width < 20)
                return;

            // Places the arrow 15 from the right edge and centres it vertically; on a 100x25
            // header it sits at (85, 10).
            drawingContext.PushTransform(
                new TranslateTransform(
                    AdornedElement.RenderSize.Width - 15,
                    (AdornedElement.RenderSize.Height - 5) / 2));

            drawingContext.DrawGeometry(Brushes.Black, null, Direction == ListSortDirection.Ascending ? _AscGeometry : _DescGeometry);

            // Undoes the PushTransform above.
            drawingContext.Pop();
        }
    }
}
