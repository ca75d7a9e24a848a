Imports System.IO
Imports System.Reflection

Public Class FormTests
    ''' <summary>
    ''' One server on a free port (0) serves every test and keeps its store between them, so the
    ''' tests that save or delete each use their own record key (11, 13, 14) and don't see one
    ''' another's documents.
    ''' </summary>
    Private Shared ReadOnly Server As New TdsServer(0)

    ''' <summary>A form as frm_PDF_Load leaves it for record key, without running frm_PDF_Load itself.</summary>
    Private Shared Function NewForm(ByVal key As Long) As frm_PDF
        ' Set before New frm_PDF so that the form's browser control is created with the WebKit
        ' engine, which reports each navigation as finished.
        Environment.SetEnvironmentVariable("MONO_BROWSER_ENGINE", "webkit")
        Dim form As New frm_PDF()
        ' Only the handle: showing the form would run frm_PDF_Load, which ends this process.
        Dim h As IntPtr = form.Handle
        ' Points the form at the shared server; myPKDD is the record key, so forms built with the
        ' same key reach the same stored record.
        SetField(form, "myConnString", "Data Source=127.0.0.1," & Server.Port & ";User ID=sa;Password=x")
        SetField(form, "myNpp", 7L)
        SetField(form, "myPKDD", key)
        Return form
    End Function

    Private Shared Sub SetField(ByVal form As frm_PDF, ByVal name As String, ByVal value As Object)
        ' GetField gives Nothing for a name the form no longer has, so a renamed field shows up
        ' here as a NullReferenceException.
        GetType(frm_PDF).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(form, value)
    End Sub

    ''' <summary>Calls a handler while a timer answers the dialogs it opens: the file dialog gets
    ''' the file name and Open, any other dialog is closed. Returns how many dialogs were seen.</summary>
    Private Shared Function CallWithDialogs(ByVal form As frm_PDF, ByVal name As String, ByVal file As String, ByVal ParamArray args() As Object) As Integer
        Dim seen As Integer = 0
        ' A Windows Forms timer ticks on the UI thread, so it runs only while the handler pumps
        ' messages, as a modal dialog does; each tick counts every other open form again, so a
        ' count of 1 means the single dialog was answered on its first tick.
        Dim timer As New Timer With {.Interval = 300}
        AddHandler timer.Tick, Sub()
                                   For Each open As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                       If open Is form Then Continue For
                                       seen += 1
                                       ' The file dialog is told apart from a message box by an
                                       ' empty ComboBox; First throws if that dialog has no button
                                       ' with the text Open.
                                       Dim fileName As ComboBox = open.Controls.OfType(Of ComboBox)().FirstOrDefault(Function(c) c.Text = "")
                                       If fileName IsNot Nothing Then
                                           fileName.Text = file
                                           open.Controls.OfType(Of Button)().First(Function(b) b.Text = "Open").PerformClick()
                                       Else
                                           open.Close()
                                       End If
                                   Next
                               End Sub
        timer.Start()
        ' Reflection's Invoke wraps anything the handler throws in a TargetInvocationException.
        GetType(frm_PDF).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).Invoke(form, args)
        timer.Dispose()
        Return seen
    End Function

    Private Shared Function NewPdf() As String
        Dim file As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".pdf")
        ' Sixteen random bytes make every file's content differ, so a byte comparison proves which
        ' document came back.
        System.IO.File.WriteAllBytes(file, Guid.NewGuid().ToByteArray())
        Return file
    End Function

    <Fact>
    Public Sub Start_DecryptsTheCallersConnectionString_AndBadBase64Throws()
        Dim form As New frm_PDF()
        Dim connection As String = "Data Source=127.0.0.1,1;User ID=sa;Password=пароль"
        ' The Cyrillic password checks that non-ASCII text survives the UTF-8 encryption and
        ' decryption.
        Assert.Equal(connection, form.DecryptString(Caller.Encrypt(connection), Caller.ParametersPassword))
        Assert.Throws(Of FormatException)(Function() form.DecryptString("not base64!", Caller.ParametersPassword))
    End Sub

    <Fact>
    Public Sub Start_WithBadParameters_EndsAtOnce()
        ' An empty argument, an encrypted connection with only one field, and ten fields whose
        ' first is not base64; each run must end within 30 seconds, and a hung one is killed so it
        ' outlives no test.
        For Each parameters As String In {"", Caller.Encrypt("Data Source=127.0.0.1,1") & "|1", "bad|1|3|5|0|0|0|1|Link|/tmp/a.pdf"}
            Dim program As Process = Process.Start(New ProcessStartInfo("mono", """" & GetType(frm_PDF).Assembly.Location & """ " & parameters) With {.UseShellExecute = False})
            Dim ended As Boolean = program.WaitForExit(30000)
            If Not ended Then program.Kill()
            Assert.True(ended, parameters)
        Next
    End Sub

    <Fact>
    Public Sub OpenFile_ShowsTheChosenFile_AndClosingEnds()
        Dim form As frm_PDF = NewForm(5)
        Dim file As String = NewPdf()
        ' The only dialog is the file dialog; it fills in the path, so the description shows it
        ' and Save becomes possible.
        Assert.Equal(1, CallWithDialogs(form, "OpenPDF_Click", file))
        Assert.Equal(file, form.txt_Description.Text)
        Assert.True(form.btn_SaveToBase.Enabled)
        Assert.False(form.btn_ClearFromBase.Enabled)
        form.Close()
        Assert.True(form.wbDocument.IsDisposed)
    End Sub

    <Fact>
    Public Sub OpenFile_RecordKeyZero_OpensNoDialog()
        ' With record key 0 the handler returns before any dialog, so the timer sees nothing.
        Assert.Equal(0, CallWithDialogs(NewForm(0), "OpenPDF_Click", NewPdf()))
    End Sub

    <Fact>
    Public Sub Link_ShowsThePath_WithAllButtonsOff()
        Dim form As frm_PDF = NewForm(5)
        ' The path is passed as the argument, not through a dialog, so the empty file name is
        ' never used and the count is ignored.
        CallWithDialogs(form, "OpenPDF", "", "/tmp/link.pdf")
        Assert.Equal("/tmp/link.pdf", form.txt_Description.Text)
        Assert.False(form.btn_LoadFromFile.Enabled Or form.btn_SaveToBase.Enabled Or form.btn_ClearFromBase.Enabled)
    End Sub

    ''' <summary>Chooses the file in Open mode and saves it: the message box and the closing follow.</summary>
    Private Shared Sub SaveToBase(ByVal key As Long, ByVal file As String)
        Dim form As frm_PDF = NewForm(key)
        CallWithDialogs(form, "OpenPDF_Click", file)
        ' The one dialog is the message box that follows the save; the form is closed afterwards,
        ' which disposes its browser.
        Assert.Equal(1, CallWithDialogs(form, "Btn_SaveToBase_Click", "", Nothing, EventArgs.Empty))
        Assert.True(form.wbDocument.IsDisposed)
    End Sub

    <Fact>
    Public Sub SaveToBase_ThenShow_GivesTheSameBytesAndDescription()
        Dim file As String = NewPdf()
        SaveToBase(11, file)
        Dim form As frm_PDF = NewForm(11)
        Dim shown As String = Nothing
        ' The engine raises DocumentCompleted for the navigation, so shown receives the local file
        ' the form wrote and displayed.
        AddHandler form.wbDocument.DocumentCompleted, Sub(sender, e) shown = e.Url.LocalPath
        form.DisplayImage()
        ' The description is the chosen path without its four-character extension, e.g.
        ' /tmp/ab.pdf gives /tmp/ab.
        Assert.Equal(file.Substring(0, file.Length - 4), form.txt_Description.Text)
        Assert.Equal(System.IO.File.ReadAllBytes(file), System.IO.File.ReadAllBytes(shown))
        Assert.True(form.btn_ClearFromBase.Enabled)
        ' A chosen file that is gone by Save: the failure is told and the form stays open.
        Dim failing As frm_PDF = NewForm(14)
        CallWithDialogs(failing, "OpenPDF_Click", file)
        ' The file is deleted after it is chosen but before Save reads it, so the save fails after
        ' its dialog.
        System.IO.File.Delete(file)
        Assert.Equal(1, CallWithDialogs(failing, "Btn_SaveToBase_Click", "", Nothing, EventArgs.Empty))
        Assert.False(failing.wbDocument.IsDisposed)
    End Sub

    <Fact>
    Public Sub Show_RecordWithoutDocument_SaysSo()
        Dim form As frm_PDF = NewForm(12)
        form.DisplayImage()
        ' Key 12 is never saved, so the store has no record for it.
        Assert.Equal("Документ отсутствует", form.txt_Description.Text)
        Assert.False(form.btn_ClearFromBase.Enabled)
    End Sub

    <Fact>
    Public Sub ClearFromBase_RemovesTheDocument()
        SaveToBase(13, NewPdf())
        ' A successful delete opens no dialog.
        Assert.Equal(0, CallWithDialogs(NewForm(13), "Btn_ClearFromBase_Click", "", Nothing, EventArgs.Empty))
        Dim form As frm_PDF = NewForm(13)
        form.DisplayImage()
        Assert.Equal("Документ отсутствует", form.txt_Description.Text)
        ' A delete that can't reach the database is told.
        SetField(form, "myConnString", "Data Source=127.0.0.1,1;Connect Timeout=1;User ID=sa;Password=x")
        Assert.Equal(1, CallWithDialogs(form, "Btn_ClearFromBase_Click", "", Nothing, EventArgs.Empty))
    End Sub
End Class
