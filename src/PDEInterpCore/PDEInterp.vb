' Discovers the arrays in the model around a domain object whose dimensions depend on that domain,
' and re-interpolates their values after the domain's discretization settings change. Assigning
' Domain takes a snapshot of the domain settings, collects block names by walking the parent's
' blocks, and registers a regex for each dependent block instance. Those regexes later let arrays
' inside such blocks count the block's open index as an extra dependent dimension. FindDependents
' must run after that assignment: it turns each dependent non-block array into a placeholder
' pattern backed by a one-, two- or three-dimensional interpolator stored in Dependents.
' Interpolate then drives those interpolators, but only while DomainChanged reports a difference
' from the snapshot.
Option Strict Off
Imports System.Text.RegularExpressions
Namespace PDEInterpCore
Friend Class PDEInterp
    ''' <summary>
    ''' One case-insensitive comparer is shared by every keyed list, so paths or patterns differing
    ''' only in letter case count as the same key.
    ''' </summary>
    Private cmp As New System.Collections.CaseInsensitiveComparer
    ''' <summary>
    ''' Maps a placeholder pattern such as "B({0}).T({1},1)" to its VarArray1D, VarArray2D or
    ''' VarArray3D interpolator; FindDependents rebuilds it.
    ''' </summary>
    Private Dependents As New SortedList(cmp)
    ''' <summary>
    ''' Holds block names with their index stripped and a leading dot, used by IsBlock as path
    ''' suffixes.
    ''' </summary>
    Private Blocks As New ArrayList
    ''' <summary>
    ''' Maps each dependent block instance regex to its BlockMatchInfo; filled while Domain is
    ''' assigned and read by FindVarArrays.
    ''' </summary>
    Private DepBlocks As New SortedList(cmp)
    Private mvarACMApp As Object
    Private mvarDebugOn As Boolean = False
    Private mvarDomain As Object
    ''' <summary>
    ''' Snapshot of the domain settings taken on assignment; DomainChanged compares the live values
    ''' against it.
    ''' </summary>
    Private tDomain As DomainInfo
    Private mvarStretchProfile As Boolean = False
    Public Property StretchProfile() As Boolean
        Get
            Return mvarStretchProfile
        End Get
        Set(ByVal value As Boolean)
            mvarStretchProfile = value
        End Set
    End Property

    Public Property Domain() As Object
        Get
            Return mvarDomain
        End Get
        Set(ByVal Value As Object)

            mvarDomain = Value
            If mvarDomain Is Nothing Then
            Else

                ' Messages from PrintOut go to the application reached through the domain.
                ACMApp = mvarDomain.Application

                ' Path must be set before the two searches below, because both skip anything whose
                ' path starts with the domain's own path.
                With tDomain
                    .Method = mvarDomain.DiscretizationMethod.Value
                    .Sections = mvarDomain.NumSections.Value
                    .Length = mvarDomain.Length.Value
                    .Spacing = mvarDomain.SpacingPreference.Value
                    .HighestOrder = mvarDomain.HighestOrderDerivative.Value
                    .Elements = mvarDomain.EndNode.Value
                    .Path = mvarDomain.GetPath
                End With

                ' Order matters: FindBlockArrays calls IsBlock, which only knows the names
                ' RecFindBlocks has just collected.
                RecFindBlocks(mvarDomain.Parent)
                FindBlockArrays(mvarDomain.Parent)

            End If
        End Set
    End Property

    ''' <summary>
    ''' Depth-first walk of the block tree; a block under the domain's own path is skipped together
    ''' with everything inside it.
    ''' </summary>
    Private Sub RecFindBlocks(ByVal Parent As Object)
        For Each b As Object In Parent.Blocks
            If Not (b.GetPath.ToString.StartsWith(tDomain.Path)) Then
                Dim st As String = b.Name.ToString
                ' Strips a trailing index so that "Stage(3)" and "Stage(4)" both become "Stage"
                ' and share one suffix.
                If st.EndsWith(")") Then st = st.Substring(0, st.LastIndexOf("("))
                ' The leading dot makes IsBlock match a whole path segment rather than the tail of
                ' a longer name.
                If Not (Blocks.Contains(st)) Then Blocks.Add("." & st)
                RecFindBlocks(b)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Holds a regex for one dependent block instance and its dependent dimension count, its own
    ''' and those of the blocks that enclose it.
    ''' </summary>
    Private Structure BlockMatchInfo
        Dim RegExString As String
        Dim Dimensions As Integer
    End Structure

    ''' <summary>
    ''' Registers a regex in DepBlocks for every dependent block instance, so arrays inside those
    ''' blocks can later inherit the block's open dimensions.
    ''' </summary>
    Private Sub FindBlockArrays(ByVal Parent As Object)
        Dim AllBlocks As New SortedList(cmp)
        Dim VA As DepArray
        Dim IntDomain As Object
        Dim EndDomain As Object
        Dim x As Object
        IntDomain = Domain.Interior.Dependents
        EndDomain = Domain.EndNode.Dependents

        For Each x In IntDomain
            If Not (x.GetPath.ToString.StartsWith(tDomain.Path)) Then
                If Not (AllBlocks.ContainsKey(x.GetPath)) Then
                    ' VA is reused, but ReDim gives every entry a fresh NonDepDimension array, so
                    ' the boxed copies stored in AllBlocks never share one.
                    VA.ArrayObject = x
                    VA.Dimensions = x.Dimensions
                    ReDim VA.NonDepDimension(VA.Dimensions)
                    AllBlocks.Add(x.GetPath, VA)
                End If
            End If
        Next

        ' Keys are paths, so an array depending on both the interior and the end node is recorded
        ' once.
        For Each x In EndDomain
            If Not (x.GetPath.ToString.StartsWith(tDomain.Path)) Then
                If Not (AllBlocks.ContainsKey(x.GetPath)) Then
                    VA.ArrayObject = x
                    VA.Dimensions = x.Dimensions
                    ReDim VA.NonDepDimension(VA.Dimensions)
                    AllBlocks.Add(x.GetPath, VA)
                End If
            End If
        Next
        Dim dd As DictionaryEntry
        Dim da As DepArray
        Dim i As Integer
        Dim j As Integer
        Dim BIfound As Boolean
        Dim BI As BlockMatchInfo
        Dim BILen As Integer
        Dim BMatch As String
        ' AllBlocks is sorted by path, and a path sorts ahead of longer paths that extend it, so
        ' an enclosing block is normally registered before the blocks inside it.
        For Each dd In AllBlocks
            da = dd.Value
            If IsBlock(da.ArrayObject.GetPath) Then
                Dim q As Object = da.ArrayObject
                da.ArrayPath = q.GetPath
                da.Dimensions = q.Dimensions
                ReDim da.NonDepDimension(da.Dimensions)
                da.DepDimensions = 0
                ' Index 0 of NonDepDimension is unused. A dependent dimension is marked Nothing,
                ' and every other dimension keeps its collection of index values.
                For i = 1 To da.Dimensions
                    If q.IsDependent(i, tDomain.Path & ".Interior") Or q.IsDependent(i, tDomain.Path & ".EndNode") Then
                        da.DepDimensions += 1
                        da.NonDepDimension(i) = Nothing
                    Else
                        da.NonDepDimension(i) = q.GetDimension(i)
                    End If
                Next
                BIfound = False
                BILen = 0
                j = 0
                'instance if only if earlier version was not found AND the earlier instance was longer (less restrictive) than any other match
                For Each ddb As DictionaryEntry In DepBlocks
                    BI = ddb.Value
                    ' Only the container part of the path, up to the last dot, is tested against
                    ' each block regex.
                    If Regex.IsMatch(da.ArrayPath.Substring(0, da.ArrayPath.LastIndexOf(".")), "^" & BI.RegExString) Then
                        If BI.RegExString.Length > BILen Then
                            BIfound = True
                            BMatch = BI.RegExString
                            BILen = BI.RegExString.Length
                            j = BI.Dimensions
                        End If
                    End If
                Next
                If BIfound Then
                    ' Example: with match "Flowsheet\.B\(\d*\)" and path "Flowsheet.B(3).C", the
                    ' prefix is replaced by the regex text and then unescaped, giving
                    ' "Flowsheet.B(*).C".
                    da.ArrayPath = Regex.Replace(da.ArrayPath, "^" & BMatch, BMatch)
                    da.ArrayPath = Regex.Replace(da.ArrayPath, "\\d\*", "*")
                    da.ArrayPath = Regex.Replace(da.ArrayPath, "\\\(", "(")
                    da.ArrayPath = Regex.Replace(da.ArrayPath, "\\\)", ")")
                    da.ArrayPath = Regex.Replace(da.ArrayPath, "\\\.", ".")
                End If
                ' The enclosing block's dimensions are passed on as PreDimensions and added to
                ' this block's own count.
                RecBlockBuild(da, 1, "", j)
            End If
        Next


    End Sub

    ''' <summary>
    ''' Matches by suffix, so any path ending in a collected ".name" counts as a block.
    ''' </summary>
    Private Function IsBlock(ByVal BlockPath As String) As Boolean
        For j As Integer = 0 To Blocks.Count - 1
            If BlockPath.EndsWith(Blocks(j)) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Expands the Cartesian product of the fixed indices, one call per combination. Example: with
    ''' two dimensions, the first dependent and the second ranging over {1,2}, this yields keys
    ''' ",*,1" and ",*,2".
    ''' </summary>
    Private Sub RecBlockBuild(ByVal BuildBlock As DepArray, ByVal Index As Integer, ByVal SeedString As String, ByVal PreDimensions As Integer)
        Dim cItem As Object
        If Index > BuildBlock.Dimensions Then
            InstanceBlock(BuildBlock, SeedString, PreDimensions)
        Else
            If BuildBlock.NonDepDimension(Index) Is Nothing Then
                RecBlockBuild(BuildBlock, Index + 1, SeedString & ",*", PreDimensions)
            Else
                For Each cItem In BuildBlock.NonDepDimension(Index)
                    If IsNumeric(cItem) Then
                        RecBlockBuild(BuildBlock, Index + 1, SeedString & "," & cItem.ToString, PreDimensions)
                    Else
                        RecBlockBuild(BuildBlock, Index + 1, SeedString & ",""" & cItem.ToString & """", PreDimensions)
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the full instance path from the key by dropping its leading comma, then stores it as
    ''' a regex when the total dependent dimension count is 1 to 3.
    ''' </summary>
    Private Sub InstanceBlock(ByVal BuildBlock As DepArray,
                              ByVal KeyString As String,
                              ByVal PreDimensions As Integer)
        Dim CompletedVariable As String
        Dim DepDimensions As Integer

        Dim BI As BlockMatchInfo

        CompletedVariable = BuildBlock.ArrayPath & "(" & KeyString.Substring(1) & ")"

        DepDimensions = BuildBlock.DepDimensions + PreDimensions

        Select Case DepDimensions
            Case 1, 2, 3
                ' Replacement text is literal apart from "$" substitutions. Each open index
                ' becomes "\d*" so it matches any digit run, and parentheses and dots are escaped
                ' to match literally; no other characters are escaped.
                CompletedVariable = Regex.Replace(CompletedVariable, "\*", "\d*")
                CompletedVariable = Regex.Replace(CompletedVariable, "\(", "\(")
                CompletedVariable = Regex.Replace(CompletedVariable, "\)", "\)")
                CompletedVariable = Regex.Replace(CompletedVariable, "\.", "\.")
                ' The first entry for a pattern is kept and later duplicates are ignored.
                If Not DepBlocks.Contains(CompletedVariable) Then
                    BI = New BlockMatchInfo
                    BI.Dimensions = DepDimensions
                    BI.RegExString = CompletedVariable
                    DepBlocks.Add(CompletedVariable, BI)
                End If
            Case Else
                PrintOut("!!" & CompletedVariable & " has too many dimensions for interpolation (3 maximum)")
        End Select

    End Sub

    ''' <summary>
    ''' Compares against the snapshot from the last Domain assignment; nothing in this class
    ''' refreshes that snapshot.
    ''' </summary>
    Public ReadOnly Property DomainChanged() As Boolean
        Get
            If mvarDomain Is Nothing Then Return False

            With tDomain
                Return _
                (.Method <> mvarDomain.DiscretizationMethod.Value) _
                Or (.Sections <> mvarDomain.NumSections.Value) _
                Or (.Length <> mvarDomain.Length.Value) _
                Or (.Spacing <> mvarDomain.SpacingPreference.Value) _
                Or (.HighestOrder <> mvarDomain.HighestOrderDerivative.Value) _
                Or (.Elements <> mvarDomain.EndNode.Value)
            End With

        End Get
    End Property

    Public Property ACMApp() As Object
        Get
            Return mvarACMApp
        End Get
        Set(ByVal Value As Object)
            mvarACMApp = Value
        End Set
    End Property

    Public Property DebugOn() As Boolean
        Get
            Return mvarDebugOn
        End Get
        Set(ByVal Value As Boolean)
            mvarDebugOn = Value
        End Set
    End Property


    ''' <summary>
    ''' Per-array working record: NonDepDimension(i) is Nothing for a dependent dimension, otherwise
    ''' the index values for dimension i; DepDimensions counts the Nothing entries.
    ''' </summary>
    Private Structure DepArray
        Dim ArrayObject As Object
        Dim ArrayPath As String
        Dim Dimensions As Integer
        Dim NonDepDimension() As Object
        Dim DepDimensions As Integer
    End Structure

    ''' <summary>
    ''' Values copied from the domain object on assignment; Path also serves as the prefix used to
    ''' exclude the domain's own contents.
    ''' </summary>
    Private Structure DomainInfo
        Dim Method As String
        Dim HighestOrder As Integer
        Dim Sections As Integer
        Dim Elements As Integer
        Dim Spacing As Double
        Dim Length As Double
        Dim Path As String
    End Structure

    Public Sub Interpolate()
        ' Or evaluates both sides, so DomainChanged is called even with no domain; its own Nothing
        ' check keeps that harmless.
        If Not (mvarDomain Is Nothing Or Not DomainChanged) Then
            mvarDomain.Parent.UpdateVariables()
            If mvarDebugOn Then PrintOut("--Interpolating")

            For Each EntryObj As System.Collections.DictionaryEntry In Dependents
                Dim VA As VarArray
                VA = CType(EntryObj.Value, VarArray)
                ' Inactive interpolators are skipped but kept in Dependents.
                If VA.IsActive Then
                    If mvarDebugOn Then PrintOut("----Interpolating " & VA.VarPattern)
                    VA.Interpolate(mvarStretchProfile)
                End If
            Next
            ' Plots are refreshed once, after every active interpolator has run.
            ACMApp.Simulation.RefreshPlots()
        End If
    End Sub

    ''' <summary>
    ''' Returns -1 with no domain, otherwise the number of interpolators found. Run it after
    ''' assigning Domain, since it relies on Blocks and DepBlocks being filled.
    ''' </summary>
    Public Function FindDependents() As Integer
        If mvarDomain Is Nothing Then Return -1

        Domain.Parent.UpdateVariables()

        ' Clearing first means a repeated call rebuilds the set instead of adding to it.
        Dependents.Clear()

        If mvarDebugOn Then
            PrintOut("Searching for dependents on " & tDomain.Path)
            With tDomain
                PrintOut("--Method = " & .Method)
                PrintOut("--Highest Order = " & .HighestOrder.ToString)
                PrintOut("--Elements = " & .Elements.ToString)
                PrintOut("--Length = " & .Length.ToString)
                PrintOut("--Sections = " & .Sections.ToString)
            End With
        End If

        FindVarArrays(Domain.Parent)

        If mvarDebugOn Then
            For Each EntryObj As System.Collections.DictionaryEntry In Dependents
                PrintOut("--Domain " & Domain.GetPath & " has dependent " & EntryObj.Key & ", type " & EntryObj.Value.GetType.ToString)
            Next
        End If
        FindDependents = Dependents.Count

    End Function

    ''' <summary>
    ''' Mirrors FindBlockArrays but for non-block arrays, and ends by creating interpolators rather
    ''' than regexes.
    ''' </summary>
    Private Sub FindVarArrays(ByVal Root As Object)

        Dim AllVariableArrays As New SortedList(cmp)
        Dim VA As DepArray
        Dim IntDomain As Object
        Dim EndDomain As Object
        Dim x As Object

        IntDomain = Domain.Interior.Dependents
        EndDomain = Domain.EndNode.Dependents

        For Each x In IntDomain
            If Not (x.GetPath.ToString.StartsWith(tDomain.Path)) Then
                ' Blocks are excluded here because FindBlockArrays has already turned them into
                ' DepBlocks regexes.
                If Not IsBlock(x.GetPath) Then
                    If Not (AllVariableArrays.ContainsKey(x.GetPath)) Then
                        VA.ArrayObject = x
                        VA.Dimensions = x.Dimensions
                        ReDim VA.NonDepDimension(VA.Dimensions)
                        AllVariableArrays.Add(x.GetPath, VA)
                    End If
                End If
            End If
        Next

        For Each x In EndDomain
            If Not (x.GetPath.ToString.StartsWith(tDomain.Path)) Then
                If Not IsBlock(x.GetPath) Then
                    If Not (AllVariableArrays.ContainsKey(x.GetPath)) Then
                        VA.ArrayObject = x
                        VA.Dimensions = x.Dimensions
                        ReDim VA.NonDepDimension(VA.Dimensions)
                        AllVariableArrays.Add(x.GetPath, VA)
                    End If
                End If
            End If
        Next

        Dim dd As DictionaryEntry
        Dim da As DepArray
        Dim j As Integer
        Dim h As Integer
        Dim BIfound As Boolean
        Dim BI As BlockMatchInfo
        Dim BILen As Integer
        Dim BMatch As String
        For Each dd In AllVariableArrays
            da = dd.Value
            da.ArrayPath = da.ArrayObject.GetPath
            da.DepDimensions = 0
            For j = 1 To da.Dimensions
                'here's the problem if the variable is dependent on the block output, but independent on the domain
                'solution is to run through the block output arrays first such that dependents there get into the list before the block input variables
                If da.ArrayObject.IsDependent(j, tDomain.Path & ".Interior") Or da.ArrayObject.IsDependent(j, tDomain.Path & ".EndNode") Then
                    da.DepDimensions += 1
                    da.NonDepDimension(j) = Nothing
                Else
                    da.NonDepDimension(j) = da.ArrayObject.GetDimension(j)
                End If
            Next
            BIfound = False
            BILen = 0
            h = 0
            'instance if only if earlier version was not found AND the earlier instance was longer (less restrictive) than any other match
            For Each ddb As DictionaryEntry In DepBlocks
                BI = ddb.Value
                ' As for blocks, the longest matching block regex wins, and h becomes the
                ' enclosing block's dependent dimension count.
                If Regex.IsMatch(da.ArrayPath.Substring(0, da.ArrayPath.LastIndexOf(".")), "^" & BI.RegExString) Then
                    If BI.RegExString.Length > BILen Then
                        BIfound = True
                        BMatch = BI.RegExString
                        BILen = BI.RegExString.Length
                        h = BI.Dimensions
                    End If
                End If
            Next
            If BIfound Then
                da.ArrayPath = Regex.Replace(da.ArrayPath, "^" & BMatch, BMatch)
                da.ArrayPath = Regex.Replace(da.ArrayPath, "\\d\*", "*")
                da.ArrayPath = Regex.Replace(da.ArrayPath, "\\\(", "(")
                da.ArrayPath = Regex.Replace(da.ArrayPath, "\\\)", ")")
                da.ArrayPath = Regex.Replace(da.ArrayPath, "\\\.", ".")
            End If
            RecArrayBuild(da, 1, "", h)
            'This is a bad subroutine name.  This subroutine checks to see whether the proposed variable path with its indexes filled in
            ' matches a real variable in the simulation.  RecArrayBuilder fills in the next set of indexes to say whether the variable path
            ' matches a variable in the simulation
        Next

        AllVariableArrays.Clear()
        AllVariableArrays = Nothing
        IntDomain = Nothing
        EndDomain = Nothing
    End Sub

    ''' <summary>
    ''' Same index enumeration as RecBlockBuild, ending in InstanceArray. A non-numeric index value
    ''' is wrapped in double quotes, and a numeric one is written bare.
    ''' </summary>
    Private Sub RecArrayBuild(ByVal BuildArray As DepArray, _
                              ByVal Index As Integer, _
                              ByVal SeedString As String, _
                              ByVal PreDimensions As Integer)

        Dim cItem As Object

        If Index > BuildArray.Dimensions Then
            InstanceArray(BuildArray, SeedString, PreDimensions)
        Else

            If BuildArray.NonDepDimension(Index) Is Nothing Then
                'Open Variable
                RecArrayBuild(BuildArray, Index + 1, SeedString & ",*", PreDimensions)
            Else
                For Each cItem In BuildArray.NonDepDimension(Index)
                    If IsNumeric(cItem) Then
                        RecArrayBuild(BuildArray, Index + 1, SeedString & "," & cItem.ToString, PreDimensions)
                    Else
                        RecArrayBuild(BuildArray, Index + 1, SeedString & ",""" & cItem.ToString & """", PreDimensions)
                    End If
                Next
            End If

        End If

    End Sub

    ''' <summary>
    ''' Turns open positions into numbered placeholders. Example: path "B(*).T" with key ",*,1"
    ''' gives "B(*).T(*,1)", then "B({0}).T({1},1)".
    ''' </summary>
    Private Sub InstanceArray(ByVal BuildArray As DepArray, ByVal KeyString As String, ByVal PreDimensions As Integer)
        Dim CompletedVariable As String
        Dim DepDimensions As Integer
        Dim i As Integer

        CompletedVariable = BuildArray.ArrayPath & "(" & KeyString.Substring(1) & ")"
        i = -1
        ' Numbering runs left to right, so an enclosing block's open index gets the lowest number.
        Do Until CompletedVariable.IndexOf("*") < 0
            i += 1
            CompletedVariable = CompletedVariable.Substring(0, CompletedVariable.IndexOf("*")) & "{" & i.ToString & "}" & CompletedVariable.Substring(CompletedVariable.IndexOf("*") + 1)
        Loop

        DepDimensions = BuildArray.DepDimensions + PreDimensions

        Select Case DepDimensions
            Case 1
                ' An existing pattern keeps its interpolator, and GetValues is not run again for
                ' it.
                If Not Dependents.Contains(CompletedVariable) Then
                    Dim VA As New VarArray1D(Domain)
                    VA.VarPattern = CompletedVariable
                    VA.GetValues()
                    Dependents.Add(CompletedVariable, VA)
                End If
            Case 2

                If Not Dependents.Contains(CompletedVariable) Then
                    Dim VA As New VarArray2D(Domain)
                    VA.VarPattern = CompletedVariable
                    VA.GetValues()
                    Dependents.Add(CompletedVariable, VA)
                End If

            Case 3

                If Not Dependents.Contains(CompletedVariable) Then
                    Dim VA As New VarArray3D(Domain)
                    VA.VarPattern = CompletedVariable
                    VA.GetValues()
                    Dependents.Add(CompletedVariable, VA)
                End If

            ' More than three dependent dimensions are reported and no interpolator is made.
            Case Else
                PrintOut("!!" & CompletedVariable & " has too many dimensions for interpolation (3 maximum)")

        End Select

    End Sub

    ''' <summary>
    ''' Any exception raised by Msg is swallowed, so a messaging failure never stops a search or an
    ''' interpolation.
    ''' </summary>
    Private Sub PrintOut(ByVal EchoText As String)
        Try
            If mvarACMApp IsNot Nothing Then mvarACMApp.Msg(EchoText)
        Catch ex As Exception

        End Try
    End Sub

End Class
End Namespace
