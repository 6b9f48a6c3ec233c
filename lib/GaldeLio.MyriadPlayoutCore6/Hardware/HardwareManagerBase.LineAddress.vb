Namespace GaldeLio.MyriadPlayoutCore6.Hardware
    Partial Public Class HardwareManagerBase
        ''' <summary>
        ''' A hardware line: the device connection it is on and its line there, both counted from 1;
        ''' 0 means not set. Kept in layout files as "device,line".
        ''' </summary>
        Public Class LineAddress
            Public Property DeviceConnectionIndex As Integer
            Public Property LineIndex As Integer

            Public Sub New()
            End Sub

            Public Sub New(deviceConnectionIndex As Integer, lineIndex As Integer)
                Me.DeviceConnectionIndex = deviceConnectionIndex
                Me.LineIndex = lineIndex
            End Sub

            Public Property AddressString As String
                Get
                    Return $"{DeviceConnectionIndex},{LineIndex}"
                End Get
                Set(value As String)
                    ' A Nothing value is read as empty, so both indices become 0.
                    Dim parts = If(value, "").Split(","c)
                    ' Val reads only the leading number, so text with none gives 0, and CInt
                    ' rounds any fraction.
                    DeviceConnectionIndex = CInt(Val(parts(0)))
                    LineIndex = If(parts.Length > 1, CInt(Val(parts(1))), 0)
                End Set
            End Property

            Public ReadOnly Property IsEmpty As Boolean
                Get
                    Return DeviceConnectionIndex = 0 AndAlso LineIndex = 0
                End Get
            End Property

            ''' <summary>
            ''' Both parts must be above 0, so "3,0" is neither valid nor empty.
            ''' </summary>
            Public ReadOnly Property HasValidLineSettings As Boolean
                Get
                    Return DeviceConnectionIndex > 0 AndAlso LineIndex > 0
                End Get
            End Property
        End Class
    End Class
End Namespace
