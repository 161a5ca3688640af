' Stand-in for the simulation host: a distribution domain, its sections, its sets of nodes and
' its settings. Units are not converted: base and current units give the same number.
Namespace Host
    Public Class Parameter(Of T)
        Private mvarValue As T
        Private ReadOnly mvarChanged As Action

        Friend Sub New(ByVal Value As T, Optional ByVal Changed As Action = Nothing, Optional ByVal Units As String = "")
            mvarValue = Value
            mvarChanged = Changed
            Me.Units = Units
        End Sub

        Public ReadOnly Property Units As String

        Public Property Value(Optional ByVal UnitsOfMeasure As String = "BaseUnits") As T
            Get
                Return mvarValue
            End Get
            Set(ByVal NewValue As T)
                mvarValue = NewValue
                If mvarChanged IsNot Nothing Then mvarChanged()
            End Set
        End Property
    End Class

    Public Class DomainSection
        Public ReadOnly Property Location As Parameter(Of Double)
        Public ReadOnly Property SpacingPreference As Parameter(Of Double)

        Friend Sub New(ByVal Location As Double, ByVal Spacing As Double, ByVal Changed As Action)
            Me.Location = New Parameter(Of Double)(Location, Changed, Domain.LengthUnits)
            SpacingPreference = New Parameter(Of Double)(Spacing, Changed, Domain.LengthUnits)
        End Sub
    End Class

    ''' <summary>The domain's whole node range (EndNode) or its interior nodes.</summary>
    Public Class DomainSet
        Friend ReadOnly Domain As Domain
        Private ReadOnly mvarName As String

        Friend Sub New(ByVal Domain As Domain, ByVal Name As String)
            Me.Domain = Domain
            mvarName = Name
        End Sub

        Public Function GetPath() As String
            Return Domain.GetPath & "." & mvarName
        End Function

        ''' <summary>The index of the last node.</summary>
        Public ReadOnly Property Value As Integer
            Get
                Return Domain.Nodes.Count - 1
            End Get
        End Property

        Friend Function Indices() As List(Of Object)
            Dim First As Integer = If(mvarName = "Interior", 1, 0)
            Dim Last As Integer = If(mvarName = "Interior", Value - 1, Value)
            Return Enumerable.Range(First, Math.Max(0, Last - First + 1)).Cast(Of Object).ToList()
        End Function

        ''' <summary>Read afresh: every array and block array with a dimension on this set, and
        ''' every array inside an instance of such a block array.</summary>
        Public ReadOnly Property Dependents As ArrayList
            Get
                Dim Found As New ArrayList
                For Each b As Block In Domain.Root.AllBlocks()
                    For Each o As IndexedObject In b.Arrays.Cast(Of IndexedObject).Concat(b.BlockArrays)
                        If o.IsOn(Me) AndAlso Not Found.Contains(o) Then Found.Add(o)
                    Next
                    For Each ba As BlockArray In b.BlockArrays.Where(Function(x) x.IsOn(Me))
                        For Each a As VariableArray In ba.Instances.Values.SelectMany(Function(x) x.AllBlocks()).SelectMany(Function(x) x.Arrays)
                            If Not Found.Contains(a) Then Found.Add(a)
                        Next
                    Next
                Next
                Return Found
            End Get
        End Property
    End Class

    Public Class Domain
        Inherits Block

        Friend Const LengthUnits As String = "m"
        Friend ReadOnly Nodes As New List(Of Double)
        Private ReadOnly mvarSections As New List(Of DomainSection)

        Public ReadOnly Property DiscretizationMethod As New Parameter(Of String)("BFD1")
        Public ReadOnly Property HighestOrderDerivative As New Parameter(Of Integer)(1)
        Public ReadOnly Property Length As Parameter(Of Double)
        Public ReadOnly Property SpacingPreference As Parameter(Of Double)
        Public ReadOnly Property NumSections As Parameter(Of Integer)
        Public ReadOnly Property EndNode As DomainSet
        Public ReadOnly Property Interior As DomainSet

        Friend Sub New(ByVal Parent As Block, ByVal Name As String, ByVal Length As Double, ByVal Spacing As Double, ByVal SectionStarts As Double())
            MyBase.New(Parent, Name)
            Me.Length = New Parameter(Of Double)(Length, AddressOf Layout, LengthUnits)
            SpacingPreference = New Parameter(Of Double)(Spacing, AddressOf SpreadSpacing, LengthUnits)
            NumSections = New Parameter(Of Integer)(SectionStarts.Length, AddressOf CutSections)
            EndNode = New DomainSet(Me, "EndNode")
            Interior = New DomainSet(Me, "Interior")
            For Each Start As Double In SectionStarts
                mvarSections.Add(New DomainSection(Start, Spacing, AddressOf Layout))
            Next
            Layout()
        End Sub

        Public ReadOnly Property Application As Application
            Get
                Return Root.Application
            End Get
        End Property

        ''' <summary>Section k (1..NumSections) starts at its Location.</summary>
        Public Function Section(ByVal k As Integer) As DomainSection
            Return mvarSections(k - 1)
        End Function

        ''' <summary>The position of node i.</summary>
        Public Function Value(ByVal i As Integer) As Parameter(Of Double)
            Return New Parameter(Of Double)(Nodes(i), Nothing, LengthUnits)
        End Function

        ''' <summary>Each section is cut into equal elements, as many as its span over its
        ''' spacing, rounded up, at least one.</summary>
        Private Sub Layout()
            Nodes.Clear()
            For k As Integer = 0 To mvarSections.Count - 1
                Dim Start As Double = mvarSections(k).Location.Value
                Dim Finish As Double = If(k = mvarSections.Count - 1, Length.Value, mvarSections(k + 1).Location.Value)
                Dim Count As Integer = Math.Max(1, CInt(Math.Ceiling((Finish - Start) / mvarSections(k).SpacingPreference.Value - 0.000001)))
                For m As Integer = 0 To Count - 1
                    Nodes.Add(Start + (Finish - Start) * m / Count)
                Next
            Next
            Nodes.Add(Length.Value)
        End Sub

        Private Sub SpreadSpacing()
            For Each s As DomainSection In mvarSections
                s.SpacingPreference.Value = SpacingPreference.Value
            Next
        End Sub

        Private Sub CutSections()
            mvarSections.Clear()
            For k As Integer = 0 To NumSections.Value - 1
                mvarSections.Add(New DomainSection(Length.Value * k / NumSections.Value, SpacingPreference.Value, AddressOf Layout))
            Next
            Layout()
        End Sub
    End Class
End Namespace
