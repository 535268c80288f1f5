' Stand-in for the ComponentOne WPF assemblies: the XAML namespace URIs the program's .xaml files name.
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.componentone.com/winfx/2006/xaml", "C1.WPF")>
<Assembly: XmlnsDefinition("http://schemas.componentone.com/winfx/2006/xaml", "C1.WPF.FlexGrid")>
<Assembly: XmlnsPrefix("http://schemas.componentone.com/winfx/2006/xaml", "c1")>
