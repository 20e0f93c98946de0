' Provides the IIntegratedEvent data that the enrollment event classes fill and
' VelocityServer.SendIntegratedEvent receives. Address and EventID are plain fields, and TimeStamp
' is fixed when the object is built. P1 to P10 all go through SetProp and GetProp, which keep the
' values in one hashtable under lower-case keys "p1" to "p10".
Option Explicit On
Imports VelocityAdapter
Public Class CVelocityEvent
    Implements IIntegratedEvent

    ''' <summary>
    ''' Starts as empty so that an event whose Address is never set reads back as "" rather than
    ''' Nothing.
    ''' </summary>
    Private m_strAddress As String = "" 'ip address of client (IP only, no "IP:" preface)
    Public Property Address() As String Implements IIntegratedEvent.Address
        Get
            Return m_strAddress
        End Get
        Set(ByVal value As String)
            m_strAddress = value
        End Set
    End Property

    Private m_intEventId As Integer 'EventID (integer range, see parent class for strings)
    Public Property EventID() As Integer Implements IIntegratedEvent.EventID
        Get
            Return m_intEventId
        End Get
        Set(ByVal value As Integer)
            m_intEventId = value
        End Set
    End Property

    Private m_dtTimeStamp As Date 'Time stamp of even
    Public ReadOnly Property TimeStamp() As Date Implements IIntegratedEvent.TimeStamp
        Get
            Return m_dtTimeStamp
        End Get
    End Property

    ''' <summary>
    ''' Holds only the slots that have a non-empty value; a missing key and an empty value read the
    ''' same.
    ''' </summary>
    Private m_htProps As Hashtable = New Hashtable 'Late Bindings hash table-->Non commaSeparatedList

    Public Sub New()
        ' Runs before any subclass constructor body, so TimeStamp records when the event object
        ' was created, not when it was sent.
        m_dtTimeStamp = Now
    End Sub

    Public Property P1() As String Implements IIntegratedEvent.P1
        Get
            Return GetProp("p1")
        End Get
        Set(ByVal value As String)
            SetProp("p1", value)
        End Set
    End Property 'Param 1

    Public Property P10() As String Implements IIntegratedEvent.P10
        Get
            Return GetProp("p10")
        End Get
        Set(ByVal value As String)
            SetProp("p10", value)
        End Set
    End Property 'param 10

    Public Property P2() As String Implements IIntegratedEvent.P2
        Get
            Return GetProp("p2")
        End Get
        Set(ByVal value As String)
            SetProp("p2", value)
        End Set
    End Property 'param 2

    Public Property P3() As String Implements IIntegratedEvent.P3
        Get
            Return GetProp("p3")
        End Get
        Set(ByVal value As String)
            SetProp("p3", value)
        End Set
    End Property 'param 3

    Public Property P4() As String Implements IIntegratedEvent.P4
        Get
            Return GetProp("p4")
        End Get
        Set(ByVal value As String)
            SetProp("p4", value)
        End Set
    End Property 'param 4

    Public Property P5() As String Implements IIntegratedEvent.P5
        Get
            Return GetProp("p5")
        End Get
        Set(ByVal value As String)
            SetProp("p5", value)
        End Set
    End Property 'param 5

    Public Property P6() As String Implements IIntegratedEvent.P6
        Get
            Return GetProp("p6")
        End Get
        Set(ByVal value As String)
            SetProp("p6", value)
        End Set
    End Property 'param 6

    Public Property P7() As String Implements IIntegratedEvent.P7
        Get
            Return GetProp("p7")
        End Get
        Set(ByVal value As String)
            SetProp("p7", value)
        End Set
    End Property 'param 7

    Public Property P8() As String Implements IIntegratedEvent.P8
        Get
            Return GetProp("p8")
        End Get
        Set(ByVal value As String)
            SetProp("p8", value)
        End Set
    End Property 'param 8

    Public Property P9() As String Implements IIntegratedEvent.P9
        Get
            Return GetProp("p9")
        End Get
        Set(ByVal value As String)
            SetProp("p9", value)
        End Set
    End Property 'param 9

    Private Sub SetProp(ByVal strVar As String, ByVal strVal As String)
        If strVar <> "" Then
            Dim strKey = LCase(strVar)
            ' The old entry is removed first because Hashtable.Add throws on a duplicate key, so
            ' setting a slot twice keeps the last value.
            If m_htProps.ContainsKey(strKey) = True Then m_htProps.Remove(strKey)
            ' An empty or Nothing value is not re-added, so assigning "" clears the slot.
            If strVal <> "" Then m_htProps.Add(strKey, strVal) 'erase if empty
        End If
    End Sub

    Private Function GetProp(ByVal strVar As String) As String
        If strVar = "" Then Return ""
        Dim strKey = LCase(strVar)
        If m_htProps.ContainsKey(strKey) = True Then
            Dim strVal As String = CStr(m_htProps(strKey))
            ' Commas are turned into semicolons only on read; the stored value is unchanged. A
            ' stored "a,b" reads as "a;b".
            Dim strSafeVal As String = Replace(strVal, ",", ";")
            Return strSafeVal
        Else
            Return ""
        End If
    End Function

End Class
