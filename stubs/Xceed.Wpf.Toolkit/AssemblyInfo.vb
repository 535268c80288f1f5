' Stand-in for Xceed.Wpf.Toolkit: the XAML namespace URIs that the program's .xaml files name.
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.xceed.com/wpf/xaml/toolkit", "Xceed.Wpf.Toolkit")>
<Assembly: XmlnsDefinition("http://schemas.microsoft.com/wpf/2008/toolkit", "Xceed.Wpf.Toolkit")>
<Assembly: XmlnsPrefix("http://schemas.xceed.com/wpf/xaml/toolkit", "xctk")>
