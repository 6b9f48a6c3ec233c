' Stand-in for Telerik UI for WPF: maps the Telerik XAML namespace onto this assembly's controls.
<Assembly: System.Windows.Markup.XmlnsDefinition("http://schemas.telerik.com/2008/xaml/presentation", "Telerik.Windows.Controls")>
<Assembly: System.Windows.Markup.XmlnsPrefix("http://schemas.telerik.com/2008/xaml/presentation", "telerik")>
