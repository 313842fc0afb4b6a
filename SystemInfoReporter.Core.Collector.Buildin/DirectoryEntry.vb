''' <summary>
''' Holds information about Directory Entry
''' </summary>
''' <remarks></remarks>
Public Class DirectoryEntry
#Region "Member Variables"

    ''' <summary>
    ''' Name of entry
    ''' </summary>
    ''' <remarks></remarks>
    Protected m_name As String

    ''' <summary>
    ''' Path of the files
    ''' </summary>
    ''' <remarks></remarks>
    Protected m_path As String

    ''' <summary>
    ''' File mask
    ''' </summary>
    ''' <remarks></remarks>
    Protected m_fileMask As String

    ''' <summary>
    ''' Whether to recurse into sub directories
    ''' </summary>
    ''' <remarks></remarks>
    Protected m_recurse As Boolean

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Name of entry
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
    ''' Path of files
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Property Path() As String
        Get
            ' A relative path resolves against the process's current directory.
            Return m_path
        End Get
        Set(ByVal value As String)
            m_path = value
        End Set
    End Property

    ''' <summary>
    ''' File mask type
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Property FileMask() As String
        Get
            ' Passed unchanged as the search pattern to Directory.GetFiles, for example
            ' "*.txt", and reused at every level when recursing.
            Return m_fileMask
        End Get
        Set(ByVal value As String)
            m_fileMask = value
        End Set
    End Property

    ''' <summary>
    ''' Whether to recurse into sub directories
    ''' </summary>
    ''' <value>False</value>
    ''' <returns>False</returns>
    ''' <remarks></remarks>
    Public Property Recurse() As Boolean
        Get
            Return m_recurse
        End Get
        Set(ByVal value As Boolean)
            ' When true, all subdirectories at any depth are listed with the same mask.
            m_recurse = value
        End Set
    End Property

#End Region

#Region "Constructor"
    ''' <summary>
    ''' Initialize the class
    ''' </summary>
    ''' <param name="name">Name of the entry</param>
    ''' <param name="path">Path of the dir</param>
    ''' <param name="fileMask">Filemask</param>
    ''' <param name="recurse">Whether to revourse into sub directory or not</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal name As String, ByVal path As String, ByVal fileMask As String, ByVal recurse As Boolean)
        ' Values are stored as given, with no checks. A bad Path or FileMask only surfaces
        ' when Directory.GetFiles throws, and Run reports that as a section error for this
        ' entry only.
        m_name = name
        m_path = path
        m_fileMask = fileMask
        m_recurse = recurse
    End Sub

#End Region
End Class
