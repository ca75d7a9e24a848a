' A Windows form that shows one PDF in a web browser control and loads, stores or deletes it in
' SQL Server through stored procedures. At start-up it reads a pipe-separated command line whose
' first field is an encrypted Base64 connection string. It decrypts that string and keeps the
' numeric keys in fields. The operation field then chooses a file dialog, a load from the
' database, or a given path. InitHPnew builds the shared parameter set for every stored-procedure
' call, and the browser's Tag carries the shown file's path into the save step.
Imports System.IO
Imports System.Data
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Text
Imports System.Drawing.Drawing2D

Public Class frm_PDF
    ''' <summary>
    ''' Receives the bytes read from the database in DisplayImage. Its buffer, up to Length, is what
    ''' gets written to the temporary PDF file.
    ''' </summary>
    Private Myms As New MemoryStream
    ''' <summary>
    ''' Fields 1 to 7 of the command line overwrite these defaults in frm_PDF_Load, and InitHPnew
    ''' passes them to each stored procedure.
    ''' </summary>
    Dim myNpp As Long = 0
    Dim myNppColumn As Long = 3
    Dim myPKDD As Long = 0
    Dim myPKMD As Long = 0
    Dim myPKCH As Long = 0
    Dim myPKNC As Long = 0
    Dim IdUser As Long = 0
    ''' <summary>
    ''' Field 8 of the command line: "Open", "Base" or "Link". Any other value leaves the browser
    ''' hidden on a blank page.
    ''' </summary>
    Dim TypeOper As String = ""
    Dim myConnString As String = ""
    ''' <summary>
    ''' Starting folder of the file dialog. It is updated to the folder of the last file opened.
    ''' </summary>
    Dim ImagePath As String
    Dim LinkPdf As String
    Dim FS As FileStream
    Private mFileNamePDF As String = ""
    ''' <summary>
    ''' Only OpenPDF_Click sets this, so the cleanup in Viewer_FormClosing runs only after a file
    ''' was chosen in the dialog.
    ''' </summary>
    Public Property FileNamePDF() As String
        Get
            Return mFileNamePDF
        End Get
        Set(ByVal value As String)
            mFileNamePDF = value
        End Set
    End Property
    ''' <summary>
    ''' Nothing happens while the DepData key is zero. A newly chosen file is not yet in the
    ''' database, so Save is enabled and Clear is disabled. Any exception is swallowed.
    ''' </summary>
    Private Sub OpenPDF_Click() Handles btn_LoadFromFile.Click
        Try
            If myPKDD = 0 Then
                Exit Sub
            End If
            Dim OD As New OpenFileDialog()
            OD.InitialDirectory = ImagePath
            OD.Filter = "PDF Files (*.pdf)|*.pdf|All Files (*.*)|*.*"
            ' Choosing the file that is already shown is handled like Cancel.
            If OD.ShowDialog(Me) = DialogResult.OK AndAlso OD.FileName <> Me.FileNamePDF Then
                Me.FileNamePDF = OD.FileName
                ' Btn_SaveToBase_Click reads the file from this Tag and stores the same path as
                ' @PhotoFileName.
                Me.wbDocument.Tag = Me.FileNamePDF
                Me.wbDocument.Navigate(Me.FileNamePDF)
                txt_Description.Text = Me.FileNamePDF
                SetNewImagePath(Path.GetDirectoryName(Me.FileNamePDF))
                btn_SaveToBase.Enabled = True
                btn_ClearFromBase.Enabled = False
                Me.wbDocument.Show()
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Shows a file given by path in read-only mode, with all three buttons disabled. Any exception
    ''' closes the form.
    ''' </summary>
    Private Sub OpenPDF(ByVal FN As String)
        Try
            Me.wbDocument.Tag = FN
            Me.wbDocument.Navigate(FN)
            txt_Description.Text = FN
            SetNewImagePath(Path.GetDirectoryName(FN))
            btn_LoadFromFile.Enabled = False
            btn_SaveToBase.Enabled = False
            btn_ClearFromBase.Enabled = False
            Me.wbDocument.Show()
        Catch ex As Exception

            Me.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Navigating to about:blank and pumping messages until the control reports Complete lets it
    ''' let go of the shown PDF before it is disposed.
    ''' </summary>
    Private Sub Viewer_FormClosing() Handles Me.FormClosing
        If Me.FileNamePDF.Length > 0 Then
            Me.wbDocument.Hide()
            Me.wbDocument.Navigate("about:blank")
            While Me.wbDocument.ReadyState <> WebBrowserReadyState.Complete
                Application.DoEvents()
                System.Threading.Thread.Sleep(100)
            End While

            Me.wbDocument.Dispose()
            System.Threading.Thread.Sleep(100)
        End If
    End Sub

    ''' <summary>
    ''' The rectangle uses the form's size from the panel's origin, so the panel shows a part of a
    ''' 45-degree gradient from Ivory to LightGray.
    ''' </summary>
    Private Sub Panel1_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Panel1.Paint
        ' Make a Rectangle with the bounds of the form.
        Dim rect As New Rectangle(0, 0, Me.Width, Me.Height)

        ' Create a LinearGradientBrush.
        Dim grad_brush As New LinearGradientBrush( _
            rect, Color.Ivory, Color.LightGray, 45.0!)

        ' Fill the rectangle.
        e.Graphics.FillRectangle(grad_brush, rect)
        grad_brush.Dispose()
    End Sub

    ''' <summary>
    ''' A missing or empty command line ends the process at once. It expects ten fields, for example
    ''' "cipher|5|3|10|20|30|40|7|Base|". With fewer fields an index error is raised, and the Catch
    ''' ends the process.
    ''' </summary>
    Private Sub frm_PDF_Load() Handles Me.Load
        Try
            Dim myCommand As String = Command()
            If myCommand Is Nothing Then End
            If myCommand = "" Then
                End
            Else
                Dim MyarrayTemp() As String
                MyarrayTemp = Split(myCommand, "|")
                myConnString = DecryptString(MyarrayTemp(0), "<parameters-password>")
                ' String to Long uses Visual Basic's implicit conversion, so a non-numeric field
                ' throws and ends the process through the Catch.
                myNpp = MyarrayTemp(1)
                myNppColumn = MyarrayTemp(2)
                myPKDD = MyarrayTemp(3)
                myPKMD = MyarrayTemp(4)
                myPKCH = MyarrayTemp(5)
                myPKNC = MyarrayTemp(6)
                IdUser = MyarrayTemp(7)
                TypeOper = MyarrayTemp(8)
                LinkPdf = MyarrayTemp(9)
            End If
            ' Double buffering with user painting keeps the gradient panel from flickering on
            ' resize.
            Me.SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint _
                     Or ControlStyles.ResizeRedraw Or ControlStyles.DoubleBuffer, True)

            ' The browser stays hidden on a blank page until one of the branches below shows a
            ' document.
            Me.wbDocument.Hide()
            Me.wbDocument.Navigate("about:blank")
            Select Case TypeOper
                Case "Open"
                    OpenPDF_Click()
                Case "Base"
                    DisplayImage()
                Case "Link"
                    OpenPDF(LinkPdf)
            End Select

        Catch ex As Exception
            End
        End Try

    End Sub

    ''' <summary>
    ''' Builds a Rijndael decryptor with default CBC mode and PKCS7 padding. Its 16-byte key comes
    ''' from the password through PasswordDeriveBytes with no salt, and its IV is zero-filled. The
    ''' returned stream decrypts only as it is read.
    ''' </summary>
    Function InternalDecrypt(ByVal data() As Byte, ByVal password As String) As CryptoStream

        Dim RMCrypto As Rijndael = Rijndael.Create()
        Dim keyDerivation As PasswordDeriveBytes = New PasswordDeriveBytes(password, Nothing)
        Dim IV() As Byte = New Byte(16) {}
        Dim ms As MemoryStream = New MemoryStream(data)
        Dim Decryptor As ICryptoTransform = RMCrypto.CreateDecryptor(keyDerivation.GetBytes(16), IV)
        Return New CryptoStream(ms, Decryptor, CryptoStreamMode.Read)

    End Function

    ''' <summary>
    ''' ReadBytes stops at the end of the stream, so the result has the exact plain-text length. For
    ''' example, 32 encrypted bytes holding 20 plain bytes return 20.
    ''' </summary>
    Function DecryptBytes(ByVal data() As Byte, ByVal password As String) As Byte()

        Dim cryptostream As CryptoStream = InternalDecrypt(data, password)
        Dim finalstream As BinaryReader = New BinaryReader(cryptostream)
        ' A CryptoStream has no Length; the plain text is never longer than the encrypted data.
        Return finalstream.ReadBytes(data.Length)

    End Function

    Function DecryptString(ByVal data As String, ByVal password As String) As String

        ' Invalid Base64 throws FormatException here. When called from frm_PDF_Load, that ends the
        ' process.
        Dim cryptostream As CryptoStream = InternalDecrypt(System.Convert.FromBase64String(data), password)
        ' StreamReader decodes as UTF-8 unless a byte-order mark says otherwise.
        Dim sr As StreamReader = New StreamReader(cryptostream)
        Return sr.ReadToEnd()

    End Function

    Private Sub SetNewImagePath(ByVal newpath As String)
        ImagePath = newpath
    End Sub


    Sub DisplayImage()
        Dim myConn As New SqlClient.SqlConnection(myConnString)
        Try
            Dim myCommand As SqlCommand
            ' myPKMD is passed as the ENP key for this lookup.
            myCommand = InitHPnew("hp_sys_image_get_info", "", myNpp, myNppColumn, myPKMD, myPKDD, myPKNC, myPKCH)
            myCommand.Parameters.Add("@DescriptionImage", SqlDbType.NVarChar, 255)
            myCommand.Parameters.Add("@PhotoFileName", SqlDbType.NVarChar, 255)

            myCommand.Parameters("@PhotoFileName").Direction = ParameterDirection.Output
            myCommand.Parameters("@DescriptionImage").Direction = ParameterDirection.Output

            myCommand.Connection = myConn
            If myConn.State = ConnectionState.Closed Then
                myConn.Open()
            End If
            myCommand.ExecuteNonQuery()
            txt_Description.Text = myCommand.Parameters("@DescriptionImage").Value.ToString
            ' A null @HideNumber means no stored document. Exit Sub still runs Finally, which
            ' closes the connection.
            If myCommand.Parameters("@HideNumber").Value Is System.DBNull.Value Then
                txt_Description.Text = "Документ отсутствует"
                Exit Sub
            End If
            Dim PrimaryKey_ENP As Long = myCommand.Parameters("@HideNumber").Value
            If myConn.State = ConnectionState.Open Then
                myConn.Close()
            End If

            myCommand.Parameters.Clear()
            ' The second call uses the returned image key as @PrimaryKey_ENP.
            myCommand = InitHPnew("hp_sys_image_get", "", myNpp, myNppColumn, PrimaryKey_ENP, myPKDD, myPKNC, myPKCH)
            myCommand.Parameters("@PrimaryKey_ENP").Value = PrimaryKey_ENP
            myCommand.Connection = myConn
            If myConn.State = ConnectionState.Closed Then
                myConn.Open()
            End If
            Dim da As New SqlDataAdapter(myCommand)
            Dim ds As DataTable = New DataTable
            da.Fill(ds)
            If ds.Rows.Count > 0 Then
                ' Only the first row is used. ImageData must hold a byte array, and anything else
                ' throws and is reported below.
                Dim ms As New MemoryStream(DirectCast(ds.Rows(0)("ImageData"), Byte()))
                ' The bytes are copied into Myms and not replaced.
                ms.WriteTo(Myms)

                ' GetTempFileName creates a file such as "tmp1A.tmp". Adding ".pdf" gives a new
                ' name, "tmp1A.tmp.pdf", whose extension tells the browser how to render it.
                Dim temppath$ = System.IO.Path.GetTempFileName() & ".pdf"
                Using FS As System.IO.FileStream = System.IO.File.OpenWrite(temppath)
                    ' GetBuffer can return an array longer than the data, so the write is limited
                    ' to Myms.Length.
                    Dim BS() As Byte = Myms.GetBuffer
                    FS.Write(BS, 0, Myms.Length)
                End Using
                Me.wbDocument.Navigate(temppath)
                Me.wbDocument.Show()
                btn_ClearFromBase.Enabled = True
                btn_SaveToBase.Enabled = True
                btn_LoadFromFile.Enabled = True
            End If
        Catch ex As Exception
            MsgBox("Документ не прочитан" & vbCrLf & ex.Message)
        Finally
            myConn.Close()
        End Try
    End Sub

    Private Function InitHPnew(ByVal CommandText As String, ByVal ConditionValue As String, _
                               ByVal myNpp As Long, ByVal myColumn As Long, _
                               ByVal PK_ENP As Long, ByVal PK_DD As Long, ByVal PK_NC As Long, ByVal PK_CH As Long) As SqlClient.SqlCommand

        Dim myCommand As SqlClient.SqlCommand = Nothing
        Try
            myCommand = New SqlCommand()
            myCommand.CommandText = CommandText
            myCommand.CommandType = CommandType.StoredProcedure
            myCommand.Parameters.Add("@PrimaryKey_ENP", SqlDbType.BigInt)
            myCommand.Parameters("@PrimaryKey_ENP").Value = PK_ENP
            myCommand.Parameters.Add("@PrimaryKey_DepData", SqlDbType.BigInt)
            myCommand.Parameters("@PrimaryKey_DepData").Value = PK_DD
            myCommand.Parameters.Add("@PrimaryKey_Chapter", SqlDbType.BigInt)
            myCommand.Parameters("@PrimaryKey_Chapter").Value = PK_CH
            myCommand.Parameters.Add("@PrimaryKey_NConfig", SqlDbType.BigInt)
            myCommand.Parameters("@PrimaryKey_NConfig").Value = PK_NC
            myCommand.Parameters.Add("@PrimaryKey_Npp", SqlDbType.BigInt)
            myCommand.Parameters("@PrimaryKey_Npp").Value = myNpp
            myCommand.Parameters.Add("@PrimaryKey_Ncolumn", SqlDbType.BigInt)
            myCommand.Parameters("@PrimaryKey_Ncolumn").Value = myColumn
            myCommand.Parameters.Add("@myConditionValue", SqlDbType.NVarChar, 400)
            myCommand.Parameters("@myConditionValue").Value = ConditionValue
            myCommand.Parameters.Add("@IdUser", SqlDbType.BigInt)
            myCommand.Parameters("@IdUser").Value = IdUser

            myCommand.Parameters.Add("@HideNumber", SqlDbType.Int)
            myCommand.Parameters("@HideNumber").Direction = ParameterDirection.Output

        Catch ex As Exception
        End Try
        Return myCommand
    End Function

    Private Sub Btn_ClearFromBase_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_ClearFromBase.Click
        Dim myConn As New SqlClient.SqlConnection(myConnString)
        Dim myCommand As SqlCommand
        Try
            myCommand = InitHPnew("hp_sys_image_del", "", myNpp, myNppColumn, myPKMD, myPKDD, myPKNC, myPKCH)
            myCommand.Parameters("@PrimaryKey_ENP").Value = myNpp
            myCommand.Parameters("@PrimaryKey_DepData").Value = myPKDD
            myCommand.Parameters.Add("@ColumnImage", SqlDbType.BigInt)
            myCommand.Parameters("@ColumnImage").Value = myNppColumn
            myCommand.Connection = myConn
            If myConn.State = ConnectionState.Closed Then
                myConn.Open()
            End If
            myCommand.ExecuteNonQuery()

        Catch ex As Exception
            MsgBox("Документ не удален" & vbCrLf & ex.Message)
        Finally
            myConn.Close()
        End Try
    End Sub

    Private Sub Btn_SaveToBase_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_SaveToBase.Click
        Dim myConn As New SqlClient.SqlConnection(myConnString)
        Dim myCommand As New SqlCommand
        Dim myConn1 As New SqlClient.SqlConnection(myConnString)
        Try
            Dim fs As New System.IO.FileStream(Me.wbDocument.Tag, IO.FileMode.Open, IO.FileAccess.Read)
            ' A Visual Basic array bound is the upper index, so Length - 1 allocates exactly
            ' Length bytes. Files over Int32 size fail in ToInt32.
            Dim MyData(fs.Length - 1) As Byte
            fs.Read(MyData, 0, System.Convert.ToInt32(fs.Length))
            fs.Close()
            If myConn1.State = ConnectionState.Closed Then
                myConn1.Open()
            End If
            myCommand.CommandText = "hp_sys_image_save"
            myCommand.CommandType = CommandType.StoredProcedure
            myCommand.Parameters.Add("@PrimaryKey", SqlDbType.BigInt)
            myCommand.Parameters("@PrimaryKey").Direction = ParameterDirection.Output
            myCommand.Parameters.Add("@Image", SqlDbType.Image)
            myCommand.Parameters("@Image").Value = MyData
            myCommand.Connection = myConn
            If myConn.State = ConnectionState.Closed Then
                myConn.Open()
            End If
            myCommand.ExecuteNonQuery()
            ' This new image key becomes @PrimaryKey_ENP of the info call below.
            Dim myPKEnp As Long = myCommand.Parameters("@PrimaryKey").Value
            myCommand.Parameters.Clear()
            ' Every ".pdf" or ".PDF" in the text is removed. For example, "C:\docs\Act.PDF"
            ' becomes "C:\docs\Act".
            txt_Description.Text = Replace(txt_Description.Text, ".pdf", "")
            txt_Description.Text = Replace(txt_Description.Text, ".PDF", "")
            myCommand = InitHPnew("hp_sys_image_save_info", "", myNpp, myNppColumn, myPKMD, myPKDD, myPKNC, myPKCH)
            myCommand.Parameters.Add("@DescriptionImage", SqlDbType.NVarChar, 255)
            myCommand.Parameters.Add("@PhotoFileName", SqlDbType.NVarChar, 255)
            myCommand.Parameters("@DescriptionImage").Value = txt_Description.Text
            myCommand.Parameters("@PhotoFileName").Value = Me.wbDocument.Tag
            myCommand.Parameters("@PrimaryKey_DepData").Value = myPKDD
            myCommand.Parameters("@PrimaryKey_ENP").Value = myPKEnp
            myCommand.Connection = myConn1
            If myConn1.State = ConnectionState.Closed Then
                myConn1.Open()
            End If
            myCommand.ExecuteNonQuery()
            MsgBox("Документ загружен")
            ' The form closes only after both calls succeed. On any error it stays open and says so.
            Me.Close()
        Catch ex As Exception
            MsgBox("Документ не загружен" & vbCrLf & ex.Message)
        Finally
            ' Both connections are closed here, whichever of the two calls failed.
            myConn.Close()
            myConn1.Close()
        End Try
    End Sub

End Class
