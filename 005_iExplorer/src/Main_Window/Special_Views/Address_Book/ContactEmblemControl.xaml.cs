/*
 * Shows a contact either as an image or as initials, exposing values derived from the Contact
 * dependency property for XAML to bind to. Each read of Image, ShowImage, ShowInitials or
 * EmblemBackground works the value out again from the current Contact. When Contact changes,
 * PropertyChanged is raised for each derived value. It is raised from the CLR setter and also from
 * the dependency-property callback, so bindings refresh whether Contact is set in code or through
 * a binding.
 */
using iExplorer.Database_Parsing.Backups.Address_Book;
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Imaging;

namespace iExplorer.Main_Window.Special_Views.Address_Book
{
  public partial class ContactEmblemControl : UserControl, INotifyPropertyChanged
  {
    public ContactEmblemControl()
    {
      InitializeComponent();
    }

    public SolidColorBrush EmblemBackground
    {
      get
      {
        // White behind a picture, otherwise a grey of RGB 199,199,204. A new brush is built on
        // every read.
        return ShowImage ? Brushes.White : new SolidColorBrush(Color.FromRgb(199, 199, 204));
      }
    }
    public ImageSource Image
    {
      get
      {
        var image = Contact?.ImageForMessages;
        // With no message image there are two outcomes. If the contact has initials, null is
        // returned so the initials show instead. If there are no initials either, including when
        // Contact is null, the bundled anonymous picture is used.
        if (image == null)
        {
          if (string.IsNullOrEmpty(Contact?.Initials))
          {
            var anon = new BitmapImage(new Uri("pack://application:,,,/Images/Messages/Anonymous.png"));
            // Freezing makes the bitmap read-only, so it can be used from any thread.
            anon.Freeze();
            return anon;
          }
        }

        return image;
      }
    }

    /// <summary>
    /// This is true whenever the contact has an image or has no initials. That includes a null
    /// Contact, which gets the anonymous picture.
    /// </summary>
    public bool ShowImage => Image != null;
    public bool ShowInitials => !string.IsNullOrEmpty(Contact?.Initials);

    public static readonly DependencyProperty ContactProperty = DependencyProperty.Register("Contact", typeof(ABPerson), typeof(ContactEmblemControl), new FrameworkPropertyMetadata(OnContactChanged));
    public ABPerson Contact
    {
      get
      {
        return (ABPerson) GetValue(ContactProperty);
      }
      set
      {
        // Setting the same contact again raises no change notifications.
        if (object.Equals(Contact, value))
          return;

        // SetValue also runs OnContactChanged, so these notifications follow the ones raised
        // there.
        SetValue(ContactProperty, value);
        OnPropertyChanged(nameof(Image));
        OnPropertyChanged(nameof(ShowImage));
        OnPropertyChanged(nameof(EmblemBackground));
        OnPropertyChanged(nameof(ShowInitials));

        OnPropertyChanged(nameof(Contact));
      }
    }

    private static void OnContactChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
      var ctrl = (ContactEmblemControl)d;
      ctrl.OnPropertyChanged(nameof(EmblemBackground));
      ctrl.OnPropertyChanged(nameof(Image));
      ctrl.OnPropertyChanged("Initials");
      ctrl.OnPropertyChanged(nameof(ShowImage));
      ctrl.OnPropertyChanged(nameof(ShowInitials));
    }

    public event PropertyChangedEventHandler PropertyChanged;
    protected void OnPropertyChanged(string name)
    {
      PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
    }
  }
}
