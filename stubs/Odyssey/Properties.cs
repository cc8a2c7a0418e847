// Stand-in for the Odyssey WPF controls library, which isn't served here: the place of its default
// control templates.
using System.Windows;

[assembly: ThemeInfo(ResourceDictionaryLocation.None, ResourceDictionaryLocation.SourceAssembly)]
