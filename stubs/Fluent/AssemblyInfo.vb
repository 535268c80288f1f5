' Stand-in for the Fluent ribbon library: the XAML namespace urn:fluent-ribbon maps to the Fluent namespace.
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("urn:fluent-ribbon", "Fluent")>
<Assembly: XmlnsPrefix("urn:fluent-ribbon", "fluent")>
