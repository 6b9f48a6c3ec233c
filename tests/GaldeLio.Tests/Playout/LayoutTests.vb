Imports GaldeLio.MyriadPlayout6.Layouts

Public Class LayoutTests

    ''' <summary>
    ''' The first login (LayoutManager.LoadLayouts) copies the layouts shipped in the Layouts folder
    ''' beside the program: a standard version-5 layout whose screen holds the players, a clock and
    ''' the log, each container placed inside the screen's grid.
    ''' </summary>
    <Fact>
    Public Sub StandardLayoutShipsBesideTheProgram()
        Dim ns As XNamespace = "http://schemas.galdelio.com/myriad/2016/windowLayout"
        Dim folder = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(LayoutInfo).Assembly.Location), "Layouts")
        Dim layout = XDocument.Load(IO.Directory.GetFiles(folder, "*.xml").Single).Root

        Assert.Equal(ns + "layout", layout.Name)
        Assert.True(Single.Parse(layout.@version, Globalization.CultureInfo.InvariantCulture) >= 5)
        Dim screen = layout.Element(ns + "screens").Element(ns + "screen")
        For Each container In screen.Element(ns + "containers").Elements(ns + "container")
            Dim position As New ContainerPosition
            Assert.True(position.SetXml(container.Element(ns + "position")))
            Assert.True(position.Row + position.RowSpan <= CInt(screen.@totalRows))
            Assert.True(position.Column + position.ColumnSpan <= CInt(screen.@totalColumns))
        Next
        Dim tileTypes = screen.Descendants(ns + "tile").Select(Function(t) t.@type)
        Assert.Equal({"ClockView", "LogView", "MediaPlayersView"}, tileTypes.OrderBy(Function(t) t))
    End Sub
End Class
