' Stand-in for the simulation host: blocks and the flowsheet that holds them.
Namespace Host
    Public Class Block
        Public ReadOnly Property Parent As Block
        Public ReadOnly Property Name As String
        Friend ReadOnly SubBlocks As New List(Of Block)
        Friend ReadOnly Domains As New List(Of Domain)
        Friend ReadOnly Arrays As New List(Of VariableArray)
        Friend ReadOnly BlockArrays As New List(Of BlockArray)
        ' An instance of a block array knows its array and its index there.
        Friend Owner As BlockArray
        Friend Index As Object()

        Friend Sub New(ByVal Parent As Block, ByVal Name As String)
            Me.Parent = Parent
            Me.Name = Name
        End Sub

        ''' <summary>Each sub-block, and the instances of each block array one by one.</summary>
        Public ReadOnly Property Blocks As List(Of Block)
            Get
                Dim All As New List(Of Block)(SubBlocks)
                For Each ba As BlockArray In BlockArrays
                    All.AddRange(ba.Instances.Values)
                Next
                Return All
            End Get
        End Property

        Public Overridable Function GetPath() As String
            If Parent.GetPath = "" Then Return Name
            Return Parent.GetPath & "." & Name
        End Function

        ''' <summary>Lays out every array and block array of this block and those below it for
        ''' the domains' present nodes.</summary>
        Public Sub UpdateVariables()
            For Each a As VariableArray In Arrays
                a.Layout()
            Next
            For Each ba As BlockArray In BlockArrays
                ba.Layout()
            Next
            For Each b As Block In Blocks.Concat(Domains)
                b.UpdateVariables()
            Next
            Root.Invalidate()
        End Sub

        Friend ReadOnly Property Root As Flowsheet
            Get
                Return If(Parent Is Nothing, DirectCast(Me, Flowsheet), Parent.Root)
            End Get
        End Property

        Friend Iterator Function AllBlocks() As IEnumerable(Of Block)
            Yield Me
            For Each b As Block In Blocks.Concat(Domains)
                For Each d As Block In b.AllBlocks()
                    Yield d
                Next
            Next
        End Function

        ''' <summary>The node positions and index values that place this block.</summary>
        Friend Function Coordinates() As Object()
            If Owner Is Nothing Then Return New Object() {}
            Return Owner.Coordinates(Index)
        End Function

        Public Function AddBlock(ByVal Name As String) As Block
            Dim b As New Block(Me, Name)
            SubBlocks.Add(b)
            Root.Invalidate()
            Return b
        End Function

        Public Function AddDomain(ByVal Name As String, ByVal Length As Double, ByVal Spacing As Double, ByVal SectionStarts As Double()) As Domain
            Dim d As New Domain(Me, Name, Length, Spacing, SectionStarts)
            Domains.Add(d)
            Root.Invalidate()
            Return d
        End Function

        ''' <summary>Sets holds, per dimension, a domain's set (EndNode or Interior) or the index
        ''' values of a fixed set.</summary>
        Public Function AddArray(ByVal Name As String, ByVal Kind As VariableKind, ByVal DefaultValue As Double, ByVal Sets As Object()) As VariableArray
            Dim a As New VariableArray(Me, Name, Kind, DefaultValue, Sets)
            Arrays.Add(a)
            a.Layout()
            Root.Invalidate()
            Return a
        End Function

        ''' <summary>Build fills each new instance with its own arrays.</summary>
        Public Function AddBlockArray(ByVal Name As String, ByVal Build As Action(Of Block), ByVal Sets As Object()) As BlockArray
            Dim ba As New BlockArray(Me, Name, Build, Sets)
            BlockArrays.Add(ba)
            ba.Layout()
            Root.Invalidate()
            Return ba
        End Function
    End Class

    Public Class Flowsheet
        Inherits Block

        Public ReadOnly Property Application As Application
        Private mvarIndex As Dictionary(Of String, Object)

        Friend Sub New(ByVal Owner As Application)
            MyBase.New(Nothing, "Flowsheet")
            Application = Owner
        End Sub

        Public Overrides Function GetPath() As String
            Return ""
        End Function

        ''' <summary>The variable element, block or domain whose path is exactly Path, in any
        ''' case; else Nothing.</summary>
        Public Function Resolve(ByVal Path As String) As Object
            If mvarIndex Is Nothing Then
                mvarIndex = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                For Each b As Block In AllBlocks()
                    mvarIndex(b.GetPath) = b
                    For Each a As VariableArray In b.Arrays
                        For Each v As Variable In a.Elements.Values
                            mvarIndex(v.Path) = v
                        Next
                    Next
                Next
            End If
            Dim Found As Object = Nothing
            mvarIndex.TryGetValue(Path, Found)
            Return Found
        End Function

        Friend Sub Invalidate()
            mvarIndex = Nothing
        End Sub
    End Class
End Namespace
