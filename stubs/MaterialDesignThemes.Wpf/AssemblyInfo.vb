' Stand-in for MaterialDesignThemes.Wpf: the XAML namespace URI that the program's .xaml files name.
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://materialdesigninxaml.net/winfx/xaml/themes", "MaterialDesignThemes.Wpf")>
<Assembly: XmlnsPrefix("http://materialdesigninxaml.net/winfx/xaml/themes", "materialDesign")>
