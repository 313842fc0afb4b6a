''' <summary>
''' Hold information about GAC Entry
''' </summary>
''' <remarks></remarks>
Public Class GACEntry
    Implements IComparable(Of GACEntry)

#Region "Member Variables"

    ''' <summary>
    ''' Name of the assembly
    ''' </summary>
    ''' <remarks></remarks>

    Protected m_name As String

    ''' <summary>
    ''' Version of the entry
    ''' </summary>
    ''' <remarks></remarks>
    Protected m_version As String

    ''' <summary>
    ''' Key value
    ''' </summary>
    ''' <remarks></remarks>
    Protected m_key As String

#End Region

#Region "Public Properties"
    ''' <summary>
    ''' Name of the entry
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Property Name() As String
        Get
            Return m_name
        End Get
        Set(ByVal value As String)
            m_name = value
        End Set
    End Property

    ''' <summary>
    ''' Version of the assembly
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Property Version() As String
        Get
            Return m_version
        End Get
        Set(ByVal value As String)
            m_version = value
        End Set
    End Property

    ''' <summary>
    ''' Key value
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Property Key() As String
        Get
            Return m_key
        End Get
        Set(ByVal value As String)
            m_key = value
        End Set
    End Property

#End Region

#Region "Constructor"
    ''' <summary>
    ''' Initialize the entry
    ''' </summary>
    ''' <param name="name">Name of the entry</param>
    ''' <param name="version">Version</param>
    ''' <param name="key">Key value</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal name As String, ByVal version As String, ByVal key As String)
        ' These go through the properties, which only store the value, with no trimming or
        ' checks.
        Me.Name = name
        Me.Version = version
        Me.Key = key
    End Sub
#End Region

#Region "Public Functions"

    ''' <summary>
    ''' Used to support sorting
    ''' </summary>
    ''' <param name="other"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CompareTo(ByVal other As GACEntry) As Integer Implements IComparable(Of GACEntry).CompareTo

        If Name <> other.Name Then
            Return String.Compare(Name, other.Name)
        Else
            Return String.Compare(Version, other.Version)
        End If
    End Function


#End Region
End Class
