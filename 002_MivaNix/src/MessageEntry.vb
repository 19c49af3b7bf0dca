''' <summary>
''' Represent System Log Entry
''' </summary>
''' <remarks>
''' <para>
'''  <see cref="MessageEntry" /> is immutable
''' </para>
''' </remarks>
Public Class MessageEntry

    ''' <summary>
    ''' Date and time of the log entry
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Time() As Date
        Get
            Return m_Time
        End Get
        Private Set(ByVal value As Date)
            m_Time = value
        End Set
    End Property
    Private m_Time As Date

    ''' <summary>
    ''' Main Message of the log entry
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Message() As String
        Get
            Return m_Message
        End Get
        Private Set(ByVal value As String)
            m_Message = value
        End Set
    End Property
    Private m_Message As String

    ''' <summary>
    ''' Primary sender IP address
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property IP() As String
        Get
            Return m_IP
        End Get
        Private Set(ByVal value As String)
            m_IP = value
        End Set
    End Property
    Private m_IP As String

    ''' <summary>
    ''' System log entry type
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Type() As MessageEntryType
        Get
            Return m_Type
        End Get
        Private Set(ByVal value As MessageEntryType)
            m_Type = value
        End Set
    End Property
    ''' <summary>
    ''' Type and Facility are not range-checked, so they can hold any value of their enum type.
    ''' </summary>
    Private m_Type As MessageEntryType

    ''' <summary>
    ''' Identifies the type of program that is logging the message
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Facility() As MessageEntryFacility
        Get
            Return m_Facility
        End Get
        Private Set(ByVal value As MessageEntryFacility)
            m_Facility = value
        End Set
    End Property
    Private m_Facility As MessageEntryFacility

    ''' <summary>
    ''' <see cref="MessageEntry" /> is immutable
    ''' </summary>
    ''' <param name="Type"></param>
    ''' <param name="Facility"></param>
    ''' <param name="Time"></param>
    ''' <param name="IP"></param>
    ''' <param name="Message"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal Type As MessageEntryType,
                    ByVal Facility As MessageEntryFacility,
                    ByVal Time As Date,
                    ByVal IP As String,
                    ByVal Message As String)

        ' These are the only writes: every setter is private, so an entry keeps the values given
        ' here for its whole lifetime.
        Me.Type = Type
        ' Time is the caller's timestamp, not the moment the entry is constructed.
        Me.Time = Time
        ' IP and Message are stored as given with no format check, and Nothing is accepted.
        Me.IP = IP
        Me.Message = Message
        Me.Facility = Facility
    End Sub

End Class
