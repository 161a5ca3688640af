' Holds a cached copy of one numbered section of a domain object, read in current units. The
' constructor stores the domain and index, then calls Refresh to pull length, location, units and
' spacing preference. Changing Location or SpacingPreference to a new value writes both back
' through Commit. The lower and upper bounds are kept only in this object and are never read from
' or written to the domain.
Namespace GUIElements
Public Class Section
    Private mvarLength As Double
    Private mvarLocation As Double
    Private mvarLocationLower As Double
    Private mvarLocationUpper As Double
    Private mvarSpacingPreference As Double
    Private mvarSpacingPreferenceLower As Double
    Private mvarSpacingPreferenceUpper As Double
    Private mvarUnits As String
    Private mvarSectionNumber As Integer
    Private mvarDomain As Object

#Region " Constructors "
    Public Sub New(ByVal Domain As Object, ByVal Index As Integer)
        mvarDomain = Domain
        mvarSectionNumber = Index
        Refresh()
    End Sub

    ''' <summary>
    ''' Rereads the cached values from the domain. Call it after the domain changes elsewhere, since
    ''' the getters return only what was last read or set here. The bound fields are left as they
    ''' are.
    ''' </summary>
    Public Sub Refresh()
        mvarLength = mvarDomain.Length.Value("CurrentUnits")
        mvarLocation = mvarDomain.Section(mvarSectionNumber).Location.Value("CurrentUnits")
        mvarUnits = mvarDomain.Section(mvarSectionNumber).Location.Units
        mvarSpacingPreference = mvarDomain.Section(mvarSectionNumber).SpacingPreference.Value("CurrentUnits")
    End Sub
#End Region

    ''' <summary>
    ''' Writes location and spacing preference together, so setting one also pushes the other's
    ''' cached value. That overwrites any change made in the domain since the last Refresh.
    ''' </summary>
    Private Sub Commit()
        mvarDomain.Section(mvarSectionNumber).Location.Value("CurrentUnits") = mvarLocation
        mvarDomain.Section(mvarSectionNumber).SpacingPreference.Value("CurrentUnits") = mvarSpacingPreference
    End Sub

#Region " Properties "
    Public ReadOnly Property SectionNumber As Integer
        Get
            SectionNumber = mvarSectionNumber
        End Get
    End Property

    Public Property Location() As Double
        Get
            Return mvarLocation
        End Get
        Set(ByVal Value As Double)
            ' An equal value skips Commit, so setting 2.5 when 2.5 is cached writes nothing to the
            ' domain.
            If Value <> mvarLocation Then
                mvarLocation = Value
                Commit()
            End If
        End Set
    End Property

    Public Property LocationLower() As Double
        Get
            Return mvarLocationLower
        End Get
        Set(ByVal Value As Double)
            mvarLocationLower = Value
        End Set
    End Property

    Public Property LocationUpper() As Double
        Get
            Return mvarLocationUpper
        End Get
        Set(ByVal Value As Double)
            mvarLocationUpper = Value
        End Set
    End Property

    Public Property SpacingPreference() As Double
        Get
            Return mvarSpacingPreference
        End Get
        Set(ByVal Value As Double)
            If Value <> mvarSpacingPreference Then
                mvarSpacingPreference = Value
                Commit()
            End If
        End Set
    End Property

    Public Property SpacingPreferenceLower() As Double
        Get
            Return mvarSpacingPreferenceLower
        End Get
        Set(ByVal Value As Double)
            mvarSpacingPreferenceLower = Value
        End Set
    End Property

    Public Property SpacingPreferenceUpper() As Double
        Get
            Return mvarSpacingPreferenceUpper
        End Get
        Set(ByVal Value As Double)
            mvarSpacingPreferenceUpper = Value
        End Set
    End Property

    ReadOnly Property Units() As String
        Get
            Return mvarUnits
        End Get
    End Property
#End Region

End Class
End Namespace
