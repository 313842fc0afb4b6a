''' <summary>
''' Holds information about Event Log Entry
''' </summary>
''' <history>
'''     Interface for Collectors Enhancement
'''     ----------------------------------------------------------------------------
'''     Class Collectors change:
'''         EventLogEntry class
'''             Remove CONST_all
''' </history>
Public Class EventLogEntry
#Region "Member Variables"


    ''' <summary>
    ''' Machine name
    ''' </summary>
    ''' <remarks></remarks>
    Protected m_machine As String

    ''' <summary>
    ''' Name of the event log
    ''' </summary>
    ''' <remarks></remarks>
    Protected m_name As String

    ''' <summary>
    ''' Types of event
    ''' </summary>
    ''' <remarks></remarks>
    Protected m_type() As String

    ''' <summary>
    ''' Number of enries to be retrieved
    ''' </summary>
    ''' <remarks></remarks>
    Protected m_number As Integer

#End Region

#Region "Public Properties"
    ''' <summary>
    ''' Name of the machine
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Property Machine() As String
        Get
            Return m_machine
        End Get
        Set(ByVal value As String)
            m_machine = value
        End Set
    End Property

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
    ''' Type of event
    ''' </summary>
    ''' <value>Arr of String</value>
    ''' <returns>Arr of String</returns>
    ''' <remarks></remarks>
    Public Property Type() As String()
        Get
            Return m_type
        End Get
        Set(ByVal value As String())
            m_type = value
        End Set
    End Property

    ''' <summary>
    ''' Number of entry to be retrieved
    ''' </summary>
    ''' <value>Int</value>
    ''' <returns>Int</returns>
    ''' <remarks></remarks>
    Public Property Number() As Integer
        Get
            Return m_number
        End Get
        Set(ByVal value As Integer)
            m_number = value
        End Set
    End Property

#End Region

#Region "Constructor"
    ''' <summary>
    ''' Initialize the object
    ''' </summary>
    ''' <param name="machine">Name of the computer</param>
    ''' <param name="name">Name of event log</param>
    ''' <param name="type">Type of event</param>
    ''' <param name="number">Number of entries to be retrieved</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal machine As String, ByVal name As String, ByVal type As String, ByVal number As String)
        m_machine = machine
        m_name = name

        ' Strip the string
        type = type.Replace(" ", "")
        ' For example, "Error, Warning" becomes {"Error", "Warning"}. An empty Type gives
        ' {""}, which matches no event, so nothing is written for that log. type and number
        ' must not be Nothing.
        m_type = type.Split(","c)

        ' Check all convert
        If number.ToLower = "all" Then
            m_number = Integer.MaxValue
        Else
            m_number = Convert.ToInt32(number)
        End If
    End Sub

#End Region

#Region "Utility Functions"
    ''' <summary>
    ''' Determine if we are doing work of local machine
    ''' </summary>
    ''' <returns>True - local machine. False other otherwise</returns>
    ''' <remarks>
    ''' An empty machine name stands for the local machine
    ''' </remarks>
    Public Function isLocalMachine() As Boolean
        ' Configuration values come through Convert.ToString, so an empty Machine value
        ' arrives as "". Both "" and Nothing count as local.
        Return m_machine Is Nothing OrElse m_machine = ""
    End Function

    ''' <summary>
    ''' Retrieve the machine name
    ''' </summary>
    ''' <returns>Computer name</returns>
    ''' <remarks>
    ''' This function return the equivalent standard to represent the
    ''' local machine is requested.
    ''' </remarks>
    Public Function getMachineName() As String
        If Me.isLocalMachine Then
            ' "." is the name System.Diagnostics.EventLog accepts for the local computer.
            Return "."
        End If

        Return m_machine
    End Function

    ''' <summary>
    ''' Determine if the event type is in the list that is to be recorded
    ''' </summary>
    ''' <param name="typeStr">Type of event</param>
    ''' <returns>True, yes. False, no</returns>
    ''' <remarks></remarks>
    Public Function isTypeIncluded(ByVal typeStr As String) As Boolean
        Dim i As Integer
        ' Type must not be set to Nothing, since this loop reads its bounds.
        For i = 0 To m_type.GetUpperBound(0)
            ' The comparison is exact and whole-string. Spaces were stripped in the
            ' constructor, but case is not adjusted here, so configured names must be spelled
            ' as EntryType.ToString produces them.
            If m_type(i) = typeStr Then
                Return True
            End If
        Next i

        Return False
    End Function

#End Region
End Class
