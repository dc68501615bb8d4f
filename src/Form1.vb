' Sets up the application's SQL Server database from a small form. On load it reads or creates a
' local XML file holding the server instance, login and an auto-setup flag, and fills the text
' boxes from it. The setup button connects to master and runs a detach script, then an attach
' script, both read from the Tools folder with the token strDatabase replaced by the startup
' Database folder path. It then takes the database name from a second XML file and stores a
' connection string for that database in Setting.config beside the assembly through WriteSetting.
' With the flag set to 1, load runs the setup and closes the form.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml

Public Class Form1
    ''' <summary>
    ''' Holds the single SetupDatabase row that is read from or written to xmlSetupDatabase.xml;
    ''' only row 0 is ever used.
    ''' </summary>
    Dim dtCauHinh As New DataTable
    ''' <summary>
    ''' When this is 1, Form1_Load runs the setup and closes; it stays 0 when the settings file is
    ''' first created.
    ''' </summary>
    Dim isAutoSetup As Integer = 0
    Private Sub btnThoat_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnThoat.Click
        Me.Close()
    End Sub

    Private Sub btnCauHinh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCauHinh.Click
        Try
            Me.Cursor = Cursors.WaitCursor
            Dim str As String = ""
            Dim aSQL As String = ""
            Dim strConnection As String = ""


            Dim strDatabase As String
            strDatabase = Application.StartupPath & "\Database"

            ' Windows login while the password is empty; with a password, the login entered is used.
            strConnection = "Data Source=" + txtDataSource.Text + ";Initial Catalog=master;User ID= " & txtTenDangNhap.Text & " ;Password=" & txtMatKhau.Text & ";Connect Timeout=300;Integrated Security=" & (txtMatKhau.Text = "")
            Dim cnConnect As New SqlConnection(strConnection)
            ' The connection targets master so the detach and attach scripts can run whether or
            ' not the target database is currently on the server.
            cnConnect.Open()

            'Detach database
            If System.IO.File.Exists(Application.StartupPath & "\Tools\DetachDataSQL2005.sql") Then

                Dim strScriptFile As String
                strScriptFile = Application.StartupPath & "\Tools\DetachDataSQL2005.sql"
                Try
                    Dim file As New StreamReader(strScriptFile)
                    ' Each line is prefixed with CRLF, so the script keeps its line breaks and
                    ' starts with one blank line; a read error only shows a message, and whatever
                    ' text was read is still run.
                    While file.Peek <> -1
                        aSQL = file.ReadLine
                        str = str + vbCrLf + aSQL
                    End While
                    file.Close()
                Catch ex As Exception
                    MessageBox.Show(ex.Message)
                End Try
                aSQL = str
                ' Every occurrence of the literal token strDatabase becomes the Database folder
                ' under the startup path, e.g. C:\App\Database.
                aSQL = aSQL.Replace("strDatabase", strDatabase)
                Dim sqlCMD As New SqlCommand(aSQL, cnConnect)


                If cnConnect.State = ConnectionState.Open Then
                    Try
                        sqlCMD.ExecuteNonQuery()
                    Finally
                        ' The connection is closed here, so the attach step below has to reopen
                        ' it.
                        cnConnect.Close()
                    End Try
                End If
            End If

            ' The connection is reopened only when the detach step ran and closed it; without a
            ' detach script, the first connection is still open here.
            If cnConnect.State = ConnectionState.Closed Then
                cnConnect = New SqlConnection(strConnection)
                cnConnect.Open()
            End If
            'attach database
            For i As Integer = 0 To 0
                Try
                    str = ""
                    aSQL = ""
                    If System.IO.File.Exists(Application.StartupPath & "\Tools\AttachDataSQL2005.sql") Then

                        Dim strScriptFile As String
                        strScriptFile = Application.StartupPath & "\Tools\AttachDataSQL2005.sql"
                        Try
                            Dim file As New StreamReader(strScriptFile)
                            While file.Peek <> -1
                                aSQL = file.ReadLine

                                str = str + vbCrLf + aSQL
                            End While
                            file.Close()
                        Catch ex As Exception
                            MessageBox.Show(ex.Message)
                        End Try
                        aSQL = str
                        aSQL = aSQL.Replace("strDatabase", strDatabase)
                        Dim sqlCMD As New SqlCommand(aSQL, cnConnect)

                        If (cnConnect.State = ConnectionState.Open) Then
                            Try
                                sqlCMD.ExecuteNonQuery()
                            Finally
                                cnConnect.Close()
                            End Try

                            Exit For
                        Else
                            MessageBox.Show("Không thể kết nối tới dữ liệu.", "Thong Bao", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            Exit Sub
                        End If

                    End If
                Catch ex As Exception
                    ' With one pass, i is always 0, so any attach failure is rethrown to the outer
                    ' handler, which shows the error.
                    If i = 0 Then
                        Throw ex
                    End If
                End Try

            Next
            Dim strDatabaseName As String = ""


            Dim dtDatabase As New DataTable
            ' On the first run, a one-row table with the default name is written together with its
            ' schema, so later runs read the same name back.
            If Not System.IO.File.Exists(Application.StartupPath + "\Tools\xmlDatabase.xml") Then
                dtDatabase.Columns.Add("ID")
                dtDatabase.Columns.Add("DatabaseName")
                Dim drDatabase As DataRow = dtDatabase.NewRow
                drDatabase("ID") = "1"
                drDatabase("DatabaseName") = "sGKaraokeV21"
                dtDatabase.Rows.Add(drDatabase)
                dtDatabase.TableName = "DatabaseName"
                strDatabaseName = "sGKaraokeV21"
                dtDatabase.WriteXml(Application.StartupPath + "\Tools\xmlDatabase.xml", XmlWriteMode.WriteSchema)
            Else
                dtDatabase.ReadXml(Application.StartupPath + "\Tools\xmlDatabase.xml")
                ' If the file has no rows, the name stays empty, which skips saving the connection
                ' string and the success message.
                If dtDatabase.Rows.Count > 0 Then strDatabaseName = dtDatabase.Rows(0)("DatabaseName")
            End If

            If strDatabaseName <> "" Then
                ' This uses the same login rule as the master connection, but points at the
                ' attached database and has a shorter timeout.
                strConnection = "Data Source=" + txtDataSource.Text + ";Initial Catalog=" & strDatabaseName & ";User ID= " & txtTenDangNhap.Text & " ;Password=" & txtMatKhau.Text & ";Connect Timeout=150;Integrated Security=" & (txtMatKhau.Text = "")

                WriteSetting("constr", strConnection)

                MessageBox.Show("Đã thiết lập Database thành công!", "RalneTix", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If


            Me.Cursor = Cursors.Default
        Catch ex As Exception
            MessageBox.Show("Lỗi thiết lập dữ liệu:" + vbNewLine + ex.Message)
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Sets the connectionString attribute of the add element whose name matches key, or appends a
    ''' new element when there is no match, then saves the whole document back to Setting.config. A
    ''' document without a connectionStrings element throws before anything is changed.
    ''' </summary>
    Public Shared Sub WriteSetting(ByVal key As String, ByVal value As String)
        Dim xmlDoc As XmlDocument = loadConfigDocument()

        Dim section As XmlNode = xmlDoc.SelectSingleNode("//connectionStrings")

        If section Is Nothing Then Throw New InvalidOperationException("appSettings section not found in config file.")

        Try
            Dim elem As XmlElement = section.SelectSingleNode(String.Format("//add[@name='{0}']", key))
            If Not elem Is Nothing Then
                elem.SetAttribute("connectionString", value)
            Else
                elem = xmlDoc.CreateElement("add")
                elem.SetAttribute("name", key)
                elem.SetAttribute("connectionString", value)
                section.AppendChild(elem)
            End If
            xmlDoc.Save(getConfigFilePath())
        Catch
            Throw
        End Try
    End Sub

    Private Shared Function loadConfigDocument() As XmlDocument
        Dim xmlDoc As XmlDocument = Nothing
        Try
            xmlDoc = New XmlDocument()
            ' With no resolver, external references in the config are not fetched during Load.
            xmlDoc.XmlResolver = Nothing
            xmlDoc.Load(getConfigFilePath())
            Return xmlDoc
        Catch nofilex As IO.FileNotFoundException
            ' A missing Setting.config is reported as a general exception that wraps the original
            ' one.
            Throw New Exception("No configuration file found.", nofilex)
        End Try
    End Function

    Private Shared Function getConfigFilePath() As String
        Dim wpath As String = System.Reflection.Assembly.GetExecutingAssembly().CodeBase
        wpath = wpath.Replace("file:///", "")
        Dim arrSplit = wpath.Split("/")
        wpath = wpath.Replace(arrSplit(arrSplit.Length - 1), "") & "Setting.config"
        Return wpath
    End Function

    Private Sub Form1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        ' Alt+Shift+V toggles the three connection inputs between shown and hidden.
        If e.Alt And e.Shift And e.KeyCode = Keys.V Then
            txtDataSource.Visible = Not txtDataSource.Visible
            txtTenDangNhap.Visible = Not txtTenDangNhap.Visible
            txtMatKhau.Visible = Not txtMatKhau.Visible
        End If
    End Sub

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Any failure to start the batch file is swallowed, so the form still loads.
            Process.Start(Application.StartupPath & "\Tools\startSQLAgent.bat")
        Catch ex As Exception

        End Try
        If Not System.IO.File.Exists(Application.StartupPath + "\xmlSetupDatabase.xml") Then
            dtCauHinh.Columns.Add("ID")
            dtCauHinh.Columns.Add("AuToSetUp", GetType(Integer))
            dtCauHinh.Columns.Add("InstanceName")
            dtCauHinh.Columns.Add("UserID")
            dtCauHinh.Columns.Add("Pass")

            Dim dr As DataRow = dtCauHinh.NewRow
            dr("ID") = "1"
            dr("AuToSetUp") = 0
            dr("InstanceName") = "(local)\SQLEXPRESS"
            dr("UserID") = "sa"
            dr("Pass") = ""
            dtCauHinh.Rows.Add(dr)
            dtCauHinh.TableName = "SetupDatabase"
            dtCauHinh.WriteXml(Application.StartupPath + "\xmlSetupDatabase.xml", XmlWriteMode.WriteSchema)
        Else
            dtCauHinh.ReadXml(Application.StartupPath + "\xmlSetupDatabase.xml")
            ' Only the first row is used, and its values fill the text boxes that the setup button
            ' reads.
            isAutoSetup = dtCauHinh.Rows(0)("AuToSetUp")
            txtDataSource.Text = dtCauHinh.Rows(0)("InstanceName")
            txtTenDangNhap.Text = dtCauHinh.Rows(0)("UserID")
            txtMatKhau.Text = dtCauHinh.Rows(0)("Pass")
        End If
        If isAutoSetup = 1 Then
            ' The handler uses neither of its arguments, so Nothing is passed. Errors are caught
            ' inside it, so the form closes whether or not the setup succeeded.
            btnCauHinh_Click(Nothing, Nothing)
            Me.Close()
        End If
    End Sub
End Class
