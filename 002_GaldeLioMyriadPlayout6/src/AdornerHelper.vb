' Draws a 2-pixel solid red rectangle around a WPF element and can remove it again later.
' AddRedOutlineAdorner puts a RedOutlineAdorner on the element's adorner layer and stores that
' layer in a shared dictionary keyed by element. RemoveRedOutlineAdorner looks the layer up there,
' so it only acts on elements that were added first.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Documents

Public Class RedOutlineAdorner
  Inherits Adorner

  Private ReadOnly outlinePen As Pen

  Public Sub New(ByVal adornedElement As UIElement)
    MyBase.New(adornedElement)
    outlinePen = New Pen(Brushes.Red, 2)
    outlinePen.DashStyle = DashStyles.Solid
  End Sub

  Protected Overrides Sub OnRender(ByVal drawingContext As DrawingContext)
    MyBase.OnRender(drawingContext)
    ' The rectangle starts at the element's own origin and matches its rendered size.
    Dim rect As New Rect(AdornedElement.RenderSize)
    drawingContext.DrawRectangle(Nothing, outlinePen, rect)
  End Sub
End Class

Public Class AdornerHelper
  Private Shared adorners As New Dictionary(Of UIElement, AdornerLayer)()

  Public Shared Sub AddRedOutlineAdorner(ByVal element As UIElement)
    Dim layer As AdornerLayer = AdornerLayer.GetAdornerLayer(CType(element, Media.Visual))
    ' GetAdornerLayer gives Nothing when no adorner layer sits above the element, and then nothing
    ' is drawn or recorded.
    If layer IsNot Nothing Then
      Dim outlineAdorner As New RedOutlineAdorner(element)
      layer.Add(outlineAdorner)
      ' Adding the same element twice keeps one dictionary entry but stacks a second adorner, and
      ' the removal loop clears both.
      adorners(element) = layer
    End If
  End Sub

  Public Shared Sub RemoveRedOutlineAdorner(ByVal element As UIElement)
    If adorners.ContainsKey(element) Then
      Dim layer As AdornerLayer = adorners(element)
      Dim adornerArray() As Adorner = layer.GetAdorners(element)
      If adornerArray IsNot Nothing Then
        For Each existing As Adorner In adornerArray
          ' Only red outlines are removed, so other adorners on the element stay.
          If TypeOf existing Is RedOutlineAdorner Then
            layer.Remove(existing)
          End If
        Next
      End If
      adorners.Remove(element)
    End If
  End Sub
End Class
