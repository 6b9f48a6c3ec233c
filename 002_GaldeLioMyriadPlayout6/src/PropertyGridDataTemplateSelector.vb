' Chooses a property-grid editor template from the type of the property that a Telerik
' PropertyDefinition describes. Integer and short, single and double, audio monitor settings, and
' string properties named TimeZoneId each map to one of the four template properties. Any other
' item, or an item that is not a PropertyDefinition, returns Nothing, so no template is chosen
' here.
Imports System.Windows
Imports GaldeLio.MyriadPlayoutCore6
Imports Telerik.Windows.Controls.Data.PropertyGrid

Public Class PropertyGridDataTemplateSelector
  Inherits System.Windows.Controls.DataTemplateSelector

  Public Overrides Function SelectTemplate(ByVal item As Object, ByVal container As DependencyObject) As DataTemplate
    Dim propertyDefinition = TryCast(item, Telerik.Windows.Controls.Data.PropertyGrid.PropertyDefinition)
    If propertyDefinition Is Nothing Then
      Return Nothing
    End If

    ' The checks run in order and stop at the first exact type match, so derived or nullable types
    ' match none of them.
    If propertyDefinition.SourceProperty.PropertyType Is GetType(Integer) OrElse
       propertyDefinition.SourceProperty.PropertyType Is GetType(Short) Then
      Return IntegerPropertyDataTemplate
    ElseIf propertyDefinition.SourceProperty.PropertyType Is GetType(Single) OrElse
       propertyDefinition.SourceProperty.PropertyType Is GetType(Double) Then
      Return FloatPropertyDataTemplate
    ElseIf propertyDefinition.SourceProperty.PropertyType Is GetType(GaldeLio.AudioMonitorCore6.AudioMonitorSettings) Then
      Return AudioMonitorSettingsDataTemplate
    ElseIf propertyDefinition.SourceProperty.PropertyType Is GetType(String) AndAlso propertyDefinition.SourceProperty.Name = "TimeZoneId" Then
      Return ClockTimeZoneIdDataTemplate
    End If

    Return Nothing
  End Function

  ''' <summary>
  ''' These templates stay Nothing until they are set, and a matching property then also gets
  ''' Nothing.
  ''' </summary>
  Public Property FloatPropertyDataTemplate As System.Windows.DataTemplate
  Public Property IntegerPropertyDataTemplate As System.Windows.DataTemplate
  Public Property AudioMonitorSettingsDataTemplate As System.Windows.DataTemplate
  Public Property ClockTimeZoneIdDataTemplate As System.Windows.DataTemplate
End Class
