Imports System.IO
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the program's forms as a user would: clicks buttons through their own handlers, and
''' answers the modal dialogs and message boxes those handlers open from a WinForms timer.
''' Also writes a fresh config.xml beside CertConfig.dll (the program's AppPath) for each test.
''' </summary>
Friend Class FormDriverTests
    Public Shared ReadOnly ConfigFile As String = CertConfig.MyFunctions.AppPath() & "config.xml"
    Public Shared ReadOnly RepoDir As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
    ''' <summary>Titles of the message boxes closed so far.</summary>
    Public Shared ReadOnly MessageTitles As New List(Of String)
    ''' <summary>Texts of the message boxes closed so far.</summary>
    Public Shared ReadOnly MessageTexts As New List(Of String)
    Private Shared ReadOnly s_pending As New List(Of Func(Of Form, Boolean))
    Private Shared s_timer As Timer

    ''' <summary>Writes 008's config.xml beside the program, with the given edit applied.</summary>
    Public Shared Sub WriteConfig(Optional ByVal edit As Action(Of XmlDocument) = Nothing)
        Dim doc As New XmlDocument
        doc.Load(Path.Combine(RepoDir, "008_CCServer", "config.xml"))
        If edit IsNot Nothing Then edit(doc)
        doc.Save(ConfigFile)
    End Sub

    Public Shared Function ReadConfig() As XmlDocument
        Dim doc As New XmlDocument
        doc.Load(ConfigFile)
        Return doc
    End Function

    ''' <summary>Runs action on the next open form of type T, once.</summary>
    Public Shared Sub Answer(Of T As Form)(ByVal action As Action(Of T))
        s_pending.Add(Function(f As Form)
                          If TypeOf f IsNot T Then Return False
                          Try
                              action(DirectCast(f, T))
                          Catch ex As Exception
                              ' A failed step closes the dialog, so the test fails instead of hanging.
                              MessageTitles.Add(ex.Message)
                              f.Close()
                          End Try
                          Return True
                      End Function)
        If s_timer Is Nothing Then
            s_timer = New Timer With {.Interval = 100}
            AddHandler s_timer.Tick, AddressOf OnTick
            s_timer.Start()
        End If
    End Sub

    Private Shared Sub OnTick(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If f.GetType().Name.Contains("MessageBox") Then
                MessageTitles.Add(f.Text)
                MessageTexts.Add(CStr(f.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f)))
                f.Close()
                Continue For
            End If
            Dim match As Func(Of Form, Boolean) = s_pending.FirstOrDefault(Function(p) p(f))
            If match IsNot Nothing Then s_pending.Remove(match)
        Next
    End Sub

    ''' <summary>Raises the button's Click, as a user's click does, whether or not it is on screen.</summary>
    Public Shared Sub Click(ByVal btn As Control)
        GetType(Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(btn, New Object() {EventArgs.Empty})
        Application.DoEvents()
    End Sub

    Public Shared Function Find(Of T As Control)(ByVal parent As Control, ByVal strName As String) As T
        Return DirectCast(parent.Controls.Find(strName, True).Single(), T)
    End Function

    Public Shared Function Decrypt(ByVal strValue As String) As String
        Return New CommonVMO.Velocity().DecryptApplicationRole(strValue)
    End Function
End Class
