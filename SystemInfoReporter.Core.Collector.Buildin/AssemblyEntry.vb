''' <summary>
''' Hold information about Assembly entry
''' </summary>
''' <remarks></remarks>
Public Class AssemblyEntry
#Region "Member Variables"

    ''' <summary>
    ''' Name of entry
    ''' </summary>
    ''' <remarks></remarks>
    Protected m_name As String

    ''' <summary>
    ''' Path of the Assemblie
    ''' </summary>
    ''' <remarks></remarks>
    Protected m_path As String

    ''' <summary>
    ''' File Mask
    ''' </summary>
    ''' <remarks></remarks>
    Protected m_fileMask As String

    ''' <summary>
    ''' Recursice into subdirectories or not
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
    ''' Path of assemblies
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Property Path() As String
        Get
            Return m_path
        End Get
        Set(ByVal value As String)
            ' A relative path resolves against the process's current directory.
            m_path = value
        End Set
    End Property

    ''' <summary>
    ''' File mask
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Property FileMask() As String
        Get
            Return m_fileMask
        End Get
        Set(ByVal value As String)
            ' Passed unchanged as the search pattern to Directory.GetFiles, for example
            ' "*.dll". The same mask applies at every level when recursing.
            m_fileMask = value
        End Set
    End Property

    ''' <summary>
    ''' Wheter to recurse into the file system or not
    ''' </summary>
    ''' <value>False</value>
    ''' <returns>False</returns>
    ''' <remarks></remarks>
    Public Property Recurse() As Boolean
        Get
            Return m_recurse
        End Get
        Set(ByVal value As Boolean)
            ' When true, every subdirectory at any depth is scanned.
            m_recurse = value
        End Set
    End Property

#End Region

#Region "Constructor"
    ''' <summary>
    ''' Initialize the class
    ''' </summary>
    ''' <param name="name">Name of the entry</param>
    ''' <param name="path">Path of the assemblies</param>
    ''' <param name="fileMask">File mask</param>
    ''' <param name="recurse">Whether to recurse into subdirectory or not</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal name As String, ByVal path As String, ByVal fileMask As String, ByVal recurse As Boolean)
        ' Values are stored as given, with no checks. An empty or invalid Path or FileMask
        ' only surfaces when Directory.GetFiles throws, and Run reports that as a section
        ' error for this entry alone.
        m_name = name
        m_path = path
        m_fileMask = fileMask
        m_recurse = recurse
    End Sub

#End Region
End Class
