' Stand-in for MahApps.Metro: the XAML namespace URIs that the program's .xaml files name.
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://metro.mahapps.com/winfx/xaml/controls", "MahApps.Metro.Controls")>
<Assembly: XmlnsPrefix("http://metro.mahapps.com/winfx/xaml/controls", "mah")>
