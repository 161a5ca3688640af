' Stand-in for the simulation host: variable arrays, their elements, and block arrays.
Namespace Host
    Public Enum VariableKind
        State
        Algebraic
        Fixed
    End Enum

    ''' <summary>An array or block array indexed over domain sets and fixed index sets.</summary>
    Public MustInherit Class IndexedObject
        Friend ReadOnly Parent As Block
        Friend ReadOnly Name As String
        Private ReadOnly mvarSets As Object()

        Friend Sub New(ByVal Parent As Block, ByVal Name As String, ByVal Sets As Object())
            Me.Parent = Parent
            Me.Name = Name
            mvarSets = Sets
        End Sub

        Public Function GetPath() As String
            Return Parent.GetPath & "." & Name
        End Function

        Public ReadOnly Property Dimensions As Integer
            Get
                Return mvarSets.Length
            End Get
        End Property

        Public Function IsDependent(ByVal i As Integer, ByVal SetPath As String) As Boolean
            Return TypeOf mvarSets(i - 1) Is DomainSet AndAlso String.Equals(mvarSets(i - 1).GetPath, SetPath, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>The index values of dimension i.</summary>
        Public Function GetDimension(ByVal i As Integer) As IList
            If TypeOf mvarSets(i - 1) Is DomainSet Then Return DirectCast(mvarSets(i - 1), DomainSet).Indices()
            Return DirectCast(mvarSets(i - 1), IList)
        End Function

        Friend Function IsOn(ByVal DomainSet As DomainSet) As Boolean
            Return mvarSets.Contains(DomainSet)
        End Function

        ''' <summary>Every index of the array, as its values per dimension.</summary>
        Friend Function Indices() As List(Of Object())
            Dim All As New List(Of Object()) From {New Object() {}}
            For i As Integer = 1 To Dimensions
                Dim Values As IList = GetDimension(i)
                All = All.SelectMany(Function(t) Values.Cast(Of Object).Select(Function(x) t.Concat({x}).ToArray())).ToList()
            Next
            Return All
        End Function

        ''' <summary>As written in a path: numbers plain, text in double quotes.</summary>
        Friend Shared Function KeyOf(ByVal Index As Object()) As String
            Return String.Join(",", Index.Select(Function(x) If(TypeOf x Is String, """" & x & """", CStr(x))))
        End Function

        ''' <summary>The enclosing block's coordinates, then the node position of each domain
        ''' index and the value of each fixed one.</summary>
        Friend Function Coordinates(ByVal Index As Object()) As Object()
            Return Parent.Coordinates().Concat(Index.Select(Function(x, n) If(TypeOf mvarSets(n) Is DomainSet, CObj(DirectCast(mvarSets(n), DomainSet).Domain.Nodes(x)), x))).ToArray()
        End Function

        Friend MustOverride Sub Layout()

        ''' <summary>Keeps the entry of each index that still exists, makes one with Make for each
        ''' new index, and drops the rest.</summary>
        Protected Function Relaid(Of T)(ByVal Old As Dictionary(Of String, T), ByVal Make As Func(Of Object(), String, T)) As Dictionary(Of String, T)
            Dim Laid As New Dictionary(Of String, T)
            For Each Index As Object() In Indices()
                Dim Key As String = KeyOf(Index)
                Dim Entry As T = Nothing
                If Not Old.TryGetValue(Key, Entry) Then Entry = Make(Index, Key)
                Laid.Add(Key, Entry)
            Next
            Return Laid
        End Function
    End Class

    Public Class VariableArray
        Inherits IndexedObject

        Public ReadOnly Property Kind As VariableKind
        Public ReadOnly Property DefaultValue As Double
        Friend Elements As New Dictionary(Of String, Variable)

        Friend Sub New(ByVal Parent As Block, ByVal Name As String, ByVal Kind As VariableKind, ByVal DefaultValue As Double, ByVal Sets As Object())
            MyBase.New(Parent, Name, Sets)
            Me.Kind = Kind
            Me.DefaultValue = DefaultValue
        End Sub

        ''' <summary>An element whose index still exists keeps its value and derivative; a new one
        ''' takes the default; one out of range is removed.</summary>
        Friend Overrides Sub Layout()
            Elements = Relaid(Elements, Function(Index, Key) New Variable(Me, Index, GetPath() & "(" & Key & ")"))
        End Sub

        Public Function Element(ParamArray Index As Object()) As Variable
            Return Elements(KeyOf(Index))
        End Function

        ''' <summary>Sets each element from its coordinates (see IndexedObject.Coordinates).</summary>
        Public Sub SetValues(ByVal Values As Func(Of Object(), Double), Optional ByVal Derivatives As Func(Of Object(), Double) = Nothing)
            For Each v As Variable In Elements.Values
                v.Value = Values(Coordinates(v.Index))
                If Derivatives IsNot Nothing Then v.Derivative = Derivatives(Coordinates(v.Index))
            Next
        End Sub
    End Class

    Public Class Variable
        Private ReadOnly mvarArray As VariableArray
        Private mvarValue As Double
        Friend ReadOnly Index As Object()
        Public ReadOnly Property Path As String
        Public Property Derivative As Double

        Friend Sub New(ByVal Owner As VariableArray, ByVal Index As Object(), ByVal Path As String)
            mvarArray = Owner
            Me.Index = Index
            Me.Path = Path
            mvarValue = Owner.DefaultValue
        End Sub

        Public Property Value(Optional ByVal UnitsOfMeasure As String = "BaseUnits") As Double
            Get
                Return mvarValue
            End Get
            Set(ByVal NewValue As Double)
                mvarValue = NewValue
            End Set
        End Property

        Public ReadOnly Property IsStateVariable As Boolean
            Get
                Return mvarArray.Kind = VariableKind.State
            End Get
        End Property

        Public ReadOnly Property IsAlgebraicVariable As Boolean
            Get
                Return mvarArray.Kind = VariableKind.Algebraic
            End Get
        End Property
    End Class

    Public Class BlockArray
        Inherits IndexedObject

        Private ReadOnly mvarBuild As Action(Of Block)
        Friend Instances As New Dictionary(Of String, Block)

        Friend Sub New(ByVal Parent As Block, ByVal Name As String, ByVal Build As Action(Of Block), ByVal Sets As Object())
            MyBase.New(Parent, Name, Sets)
            mvarBuild = Build
        End Sub

        ''' <summary>Instances are kept, added or removed as the elements of an array are.</summary>
        Friend Overrides Sub Layout()
            Instances = Relaid(Instances, Function(Index, Key)
                                              Dim Instance As New Block(Parent, Name & "(" & Key & ")") With {.Owner = Me, .Index = Index}
                                              mvarBuild(Instance)
                                              Return Instance
                                          End Function)
        End Sub
    End Class
End Namespace
