// Stand-in for MahApps.Metro.IconPacks: the icon kinds the program names, and the icon controls its
// XAML shows. An icon draws as a blank square of its size (Themes/Generic.xaml): the glyphs are not here.
using System.Windows;
using System.Windows.Controls;

namespace MahApps.Metro.IconPacks
{
    public enum PackIconFontAwesomeKind
    {
        CheckCircleSolid,
        CircleO,
        CloudUploadAltSolid,
        ExclamationTriangleSolid,
        GripLinesVertical,
        QuestionCircleSolid,
        SearchSolid,
        TimesCircleSolid,
        iCloudUploadSolid,
    }

    public enum PackIconMaterialKind
    {
        Microphone,
    }

    public enum PackIconPhosphorIconsKind
    {
        CaretDown,
        CloudArrowUp,
        Export,
        Gear,
    }

    public enum PackIconRemixIconKind
    {
        QuestionLine,
    }

    /// <summary>An icon of one pack; Kind names its glyph.</summary>
    public abstract class PackIconControlBase<TKind> : Control
    {
        public static readonly DependencyProperty KindProperty = DependencyProperty.Register(
            nameof(Kind), typeof(TKind), typeof(PackIconControlBase<TKind>), new PropertyMetadata(default(TKind)));

        public TKind Kind
        {
            get => (TKind)GetValue(KindProperty);
            set => SetValue(KindProperty, value);
        }
    }

    public class PackIconPhosphorIcons : PackIconControlBase<PackIconPhosphorIconsKind>
    {
        static PackIconPhosphorIcons()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(PackIconPhosphorIcons), new FrameworkPropertyMetadata(typeof(PackIconPhosphorIcons)));
        }
    }

    public class PackIconRemixIcon : PackIconControlBase<PackIconRemixIconKind>
    {
        static PackIconRemixIcon()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(PackIconRemixIcon), new FrameworkPropertyMetadata(typeof(PackIconRemixIcon)));
        }
    }
}
