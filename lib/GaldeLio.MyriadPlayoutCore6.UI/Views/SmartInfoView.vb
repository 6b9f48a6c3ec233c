Imports GaldeLio.MyriadDatabaseCore6.SmartInfo

Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>The SmartInfo tile: the item its SmartInfo engine (the one with the tile's engine index) shows.</summary>
    Public Class SmartInfoView
        Inherits ViewTileBase

        ''' <summary>
        ''' Supplied through the constructor; when it is Nothing, SmartInfoEngine is Nothing and the
        ''' single line shows nothing.
        ''' </summary>
        Public ReadOnly Property SmartInfoEngines As SmartInfoEngines

        ''' <summary>The index of the engine shown, where one has several SmartInfo displays.</summary>
        <ViewTileLayoutSetting>
        Public Property SmartInfoEngineId As Integer

        Sub New(engines As SmartInfoEngines)
            SmartInfoEngines = engines
        End Sub

        Public ReadOnly Property SmartInfoEngine As SmartInfoEngine
            Get
                ' The engine is looked up again on each read, so a new SmartInfoEngineId or
                ' StationId takes effect at the next refresh.
                Return SmartInfoEngines?.GetEngine(SmartInfoEngineId, StationId, True)
            End Get
        End Property

        Protected Overrides Function GetDetails() As IEnumerable(Of String)
            Dim engine = SmartInfoEngine
            ' Always exactly one line: the displayed log item's title if there is one, otherwise
            ' the displayed media item's title, and Nothing when neither exists.
            Return {If(engine?.DisplayedLogItem?.ItemTitle, engine?.DisplayedMediaItem?.Title)}
        End Function

        Public Overrides Function SetXml(x As Xml.Linq.XElement, layoutBasePath As String) As Boolean
            ' If the base settings are rejected, the engine index is left unchanged.
            If Not MyBase.SetXml(x, layoutBasePath) Then Return False
            ' A layout without the setting reads as engine 0.
            SmartInfoEngineId = XmlFn.ReadSettingFromXml(Of Integer)(x, "smartInfoEngineId", 0)
            Return True
        End Function

        Public Overrides Function GetXml() As Xml.Linq.XElement
            Dim x = MyBase.GetXml
            ' Written under the same name SetXml reads, so a saved layout restores the same
            ' engine.
            x.Add(XmlFn.ToXElement(SmartInfoEngineId, "smartInfoEngineId"))
            Return x
        End Function
    End Class
End Namespace
