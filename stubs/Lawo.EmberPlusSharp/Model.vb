' Stand-in for Lawo's EmberPlusSharp: the typed Ember+ model a consumer fills from a provider's
' tree. Nodes and parameters map by identifier onto the properties and fields of the program's
' FieldNode / Root classes; a collection node's children become its Children. Values set by the
' program are sent to the provider; values the provider sends raise PropertyChanged, but for its
' report of a value the program set.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Text
Imports Lawo.EmberPlusSharp.S101

Namespace Lawo.EmberPlusSharp.Model
    Public MustInherit Class Element
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public Property Identifier As String
        ''' <summary>The provider's description of the element, when it gives one.</summary>
        Public Property Description As String
        Friend Property Path As Integer() = {}
        Friend Property Owner As ConsumerBase

        Protected Sub RaisePropertyChanged(name As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        End Sub
    End Class

    Friend Interface IProviderValue
        Sub SetFromProvider(value As Tlv, minimum As Tlv, maximum As Tlv)
    End Interface

    Public MustInherit Class ParameterBase(Of T)
        Inherits Element
        Implements IProviderValue

        Private _Value As T
        ''' <summary>The values set here that the provider hasn't yet reported back, oldest first.</summary>
        Private ReadOnly _Sent As New List(Of T)

        ''' <summary>The parameter's value; setting it sends it to the provider.</summary>
        Public Property Value As T
            Get
                Return _Value
            End Get
            Set(value As T)
                If Equals(_Value, value) Then Return
                _Value = value
                RaisePropertyChanged(NameOf(Me.Value))
                If Owner Is Nothing Then Return
                SyncLock _Sent
                    _Sent.Add(value)
                End SyncLock
                Owner.SendValue(Path, Encode(value))
            End Set
        End Property

        Friend MustOverride Function Encode(value As T) As Tlv
        Friend MustOverride Function Decode(value As Tlv) As T

        Private Sub SetFromProvider(value As Tlv, minimum As Tlv, maximum As Tlv) Implements IProviderValue.SetFromProvider
            SetLimits(minimum, maximum)
            If value Is Nothing Then Return
            Dim decoded = Decode(value)
            ' The provider reporting back a value set here confirms that set: it is no change of its own.
            SyncLock _Sent
                Dim sentIndex = _Sent.IndexOf(decoded)
                _Sent.RemoveRange(0, sentIndex + 1)
                If sentIndex >= 0 Then Return
            End SyncLock
            If Equals(_Value, decoded) Then Return
            _Value = decoded
            RaisePropertyChanged(NameOf(Me.Value))
        End Sub

        Friend Overridable Sub SetLimits(minimum As Tlv, maximum As Tlv)
        End Sub
    End Class

    Public NotInheritable Class BooleanParameter
        Inherits ParameterBase(Of Boolean)

        Friend Overrides Function Encode(value As Boolean) As Tlv
            Return Tlv.Primitive(1, {If(value, CByte(&HFF), CByte(0))})
        End Function

        Friend Overrides Function Decode(value As Tlv) As Boolean
            Return value.Value.Any(Function(b) b <> 0)
        End Function
    End Class

    Public NotInheritable Class IntegerParameter
        Inherits ParameterBase(Of Long)

        Public Property Minimum As Long?
        Public Property Maximum As Long?

        Friend Overrides Function Encode(value As Long) As Tlv
            Return Tlv.FromLong(value)
        End Function

        Friend Overrides Function Decode(value As Tlv) As Long
            Return value.AsLong
        End Function

        Friend Overrides Sub SetLimits(minimum As Tlv, maximum As Tlv)
            If minimum IsNot Nothing Then Me.Minimum = minimum.AsLong
            If maximum IsNot Nothing Then Me.Maximum = maximum.AsLong
        End Sub
    End Class

    Public NotInheritable Class StringParameter
        Inherits ParameterBase(Of String)

        Friend Overrides Function Encode(value As String) As Tlv
            Return Tlv.Primitive(12, Encoding.UTF8.GetBytes(If(value, "")))
        End Function

        Friend Overrides Function Decode(value As Tlv) As String
            Return Encoding.UTF8.GetString(value.Value)
        End Function
    End Class

    Public NotInheritable Class EnumParameter(Of TEnum As Structure)
        Inherits ParameterBase(Of TEnum)

        Friend Overrides Function Encode(value As TEnum) As Tlv
            Return Tlv.FromLong(Convert.ToInt64(value))
        End Function

        Friend Overrides Function Decode(value As Tlv) As TEnum
            Return CType([Enum].ToObject(GetType(TEnum), value.AsLong), TEnum)
        End Function
    End Class

    ''' <summary>A node whose children are the properties and fields of T, by identifier.</summary>
    Public MustInherit Class FieldNode(Of T As FieldNode(Of T))
        Inherits Element
    End Class

    Public MustInherit Class Root(Of T As Root(Of T))
        Inherits FieldNode(Of T)
    End Class

    Friend Interface ICollectionNode
        ReadOnly Property ItemType As Type
        Sub Add(item As Element)
    End Interface

    ''' <summary>A node whose children are all of type T.</summary>
    Public NotInheritable Class CollectionNode(Of T As Element)
        Inherits Element
        Implements ICollectionNode

        Private ReadOnly _Children As New List(Of T)

        Public ReadOnly Property Children As IReadOnlyList(Of T)
            Get
                SyncLock _Children
                    Return _Children.ToList
                End SyncLock
            End Get
        End Property

        Private ReadOnly Property ItemType As Type Implements ICollectionNode.ItemType
            Get
                Return GetType(T)
            End Get
        End Property

        Private Sub Add(item As Element) Implements ICollectionNode.Add
            SyncLock _Children
                _Children.Add(DirectCast(item, T))
            End SyncLock
        End Sub
    End Class

    ''' <summary>Reads a provider's tree into the model and sends the values the program sets.</summary>
    Public MustInherit Class ConsumerBase
        Private Const GetDirectory As Integer = 32
        Private ReadOnly _Client As S101Client
        Private ReadOnly _Elements As New Dictionary(Of String, Element)
        Private ReadOnly _Pending As New HashSet(Of String)
        Protected ReadOnly Ready As New TaskCompletionSource(Of Boolean)

        Friend Sub New(client As S101Client, root As Element)
            _Client = client
            root.Owner = Me
            _Elements("") = root
            AddHandler client.EmberDataReceived, AddressOf OnEmberData
        End Sub

        Protected Sub StopReading()
            RemoveHandler _Client.EmberDataReceived, AddressOf OnEmberData
        End Sub

        Private Shared Function Message(element As Tlv) As Byte()
            Return Tlv.Make(Tlv.Application, 0, Tlv.Make(Tlv.Application, 11, Tlv.Make(Tlv.Context, 0, element))).Encode
        End Function

        Protected Function RequestDirectoryAsync(path As Integer()) As Task
            SyncLock _Elements
                _Pending.Add(String.Join(".", path))
            End SyncLock
            Dim command = Tlv.Make(Tlv.Application, 2, Tlv.Make(Tlv.Context, 0, Tlv.FromLong(GetDirectory)))
            If path.Length = 0 Then Return _Client.SendEmberAsync(Message(command))
            Return _Client.SendEmberAsync(Message(Tlv.Make(Tlv.Application, 10, Tlv.Make(Tlv.Context, 0, Tlv.FromPath(path)),
                                                          Tlv.Make(Tlv.Context, 2, Tlv.Make(Tlv.Application, 4, Tlv.Make(Tlv.Context, 0, command))))))
        End Function

        Friend Sub SendValue(path As Integer(), value As Tlv)
            Dim sending = _Client.SendEmberAsync(Message(Tlv.Make(Tlv.Application, 9, Tlv.Make(Tlv.Context, 0, Tlv.FromPath(path)),
                                                                   Tlv.Make(Tlv.Context, 1, Tlv.Make(Tlv.Universal, 17, Tlv.Make(Tlv.Context, 2, value))))))
        End Sub

        Private Sub OnEmberData(payload As Byte())
            Dim requests As New List(Of Integer())
            SyncLock _Elements
                Dim position = 0
                For Each root In Tlv.Decode(payload, position, payload.Length).Where(Function(r) r.TagClass = Tlv.Application AndAlso r.Number = 0)
                    For Each collection In root.Children.Where(Function(c) c.TagClass = Tlv.Application AndAlso c.Number = 11)
                        For Each item In collection.Children
                            Dim element = item.Children.FirstOrDefault
                            If element IsNot Nothing AndAlso (element.Number = 1 OrElse element.Number = 3) Then _Pending.Remove("")
                            ProcessElement(element, {}, requests)
                        Next
                    Next
                Next
                For Each path In requests
                    _Pending.Add(String.Join(".", path))
                Next
                If _Pending.Count = 0 Then Ready.TrySetResult(True)
            End SyncLock
            For Each path In requests
                Dim sending = RequestDirectoryAsync(path)
            Next
        End Sub

        Private Sub ProcessElement(t As Tlv, parentPath As Integer(), requests As List(Of Integer()))
            If t Is Nothing OrElse t.TagClass <> Tlv.Application Then Return
            Dim path As Integer()
            Select Case t.Number
                Case 1, 3
                    path = parentPath.Concat({CInt(t.Item(0).AsLong)}).ToArray
                Case 9, 10
                    path = t.Item(0).AsPath
                Case Else
                    Return
            End Select
            Dim isNode = t.Number = 3 OrElse t.Number = 10
            Dim contents = t.Item(1)
            Dim key = String.Join(".", path)
            Dim element As Element = Nothing
            If Not _Elements.TryGetValue(key, element) Then
                element = CreateElement(path, If(contents?.Item(0) Is Nothing, Nothing, Encoding.UTF8.GetString(contents.Item(0).Value)))
                If element Is Nothing Then Return
            End If
            If contents?.Item(1) IsNot Nothing Then element.Description = Encoding.UTF8.GetString(contents.Item(1).Value)
            If contents IsNot Nothing Then TryCast(element, IProviderValue)?.SetFromProvider(contents.Item(2), contents.Item(3), contents.Item(4))
            If contents?.Item(5) IsNot Nothing AndAlso TypeOf element Is IProviderAccess Then DirectCast(element, IProviderAccess).Access = CType(contents.Item(5).AsLong, ParameterAccess)
            Dim children = t.Item(2)
            If children IsNot Nothing Then
                _Pending.Remove(key)
                For Each child In children.Children
                    ProcessElement(child.Children.FirstOrDefault, path, requests)
                Next
            ElseIf isNode AndAlso Not _Pending.Contains(key) AndAlso Not requests.Any(Function(r) r.SequenceEqual(path)) Then
                requests.Add(path)
            End If
        End Sub

        ''' <summary>Makes the model element for a new provider element under its parent, or Nothing when the model has no place for it.</summary>
        Private Function CreateElement(path As Integer(), identifier As String) As Element
            Dim parent As Element = Nothing
            If identifier Is Nothing OrElse Not _Elements.TryGetValue(String.Join(".", path.Take(path.Length - 1)), parent) Then Return Nothing
            Dim created As Element
            Dim collection = TryCast(parent, ICollectionNode)
            If collection IsNot Nothing Then
                created = CType(Activator.CreateInstance(collection.ItemType), Element)
                Prepare(created, identifier, path)
                collection.Add(created)
            Else
                Dim name = identifier.Replace(" ", "_")
                Const flags = BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase
                Dim named = parent.GetType.GetMembers(BindingFlags.Public Or BindingFlags.Instance).FirstOrDefault(Function(m) m.GetCustomAttribute(Of ElementAttribute)?.Identifier = identifier)
                Dim propertyInfo = If(TryCast(named, PropertyInfo), If(named Is Nothing, parent.GetType.GetProperty(name, flags), Nothing))
                Dim fieldInfo = If(propertyInfo Is Nothing, If(TryCast(named, FieldInfo), parent.GetType.GetField(name, flags)), Nothing)
                Dim memberType = If(propertyInfo?.PropertyType, fieldInfo?.FieldType)
                If memberType Is Nothing OrElse Not GetType(Element).IsAssignableFrom(memberType) Then Return Nothing
                created = CType(Activator.CreateInstance(memberType), Element)
                Prepare(created, identifier, path)
                If propertyInfo IsNot Nothing Then propertyInfo.SetValue(parent, created) Else fieldInfo.SetValue(parent, created)
            End If
            _Elements(String.Join(".", path)) = created
            Return created
        End Function

        Private Sub Prepare(element As Element, identifier As String, path As Integer())
            element.Identifier = identifier
            element.Path = path
            element.Owner = Me
        End Sub
    End Class

    Public NotInheritable Class Consumer(Of TRoot As {Root(Of TRoot), New})
        Inherits ConsumerBase
        Implements IDisposable

        Private Sub New(client As S101Client, root As TRoot)
            MyBase.New(client, root)
            Me.Root = root
        End Sub

        Public ReadOnly Property Root As TRoot

        ''' <summary>Reads the provider's tree; fails when it doesn't come within ten seconds.</summary>
        Public Shared Async Function CreateAsync(client As S101Client) As Task(Of Consumer(Of TRoot))
            Dim consumer As New Consumer(Of TRoot)(client, New TRoot)
            Await consumer.RequestDirectoryAsync({})
            If Await Task.WhenAny(consumer.Ready.Task, Task.Delay(TimeSpan.FromSeconds(10))) IsNot consumer.Ready.Task Then
                consumer.Dispose()
                Throw New TimeoutException("The Ember+ provider did not send its tree.")
            End If
            Return consumer
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            StopReading()
        End Sub
    End Class
End Namespace

Namespace Lawo.EmberPlusSharp.Model
    ''' <summary>Names the provider element a property stands for, where the property's name differs.</summary>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field)>
    Public NotInheritable Class ElementAttribute
        Inherits Attribute

        Public Property Identifier As String
        Public Property IsOptional As Boolean
    End Class
End Namespace
