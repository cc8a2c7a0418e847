/*
 * Points the control's default style key at its own type, so themes style it.
 */
using System.Windows;
using System.Windows.Controls;

namespace BriviTor_WPF
{
    public class CustomControl1 : Control
    {
        static CustomControl1()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(CustomControl1), new FrameworkPropertyMetadata(typeof(CustomControl1)));
        }
    }
}
