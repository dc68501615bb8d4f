''' <summary>
''' Puts the files beside the program back as a first run finds them, and shows Form1 as the
''' program does, answering each message box and keeping its caption and text.
''' </summary>
Public MustInherit Class ProgramFiles
    Protected Const Success As String = "RalneTix: Đã thiết lập Database thành công!"
    Protected Shared ReadOnly Boxes As String() = {"txtDataSource", "txtTenDangNhap", "txtMatKhau"}

    ''' <summary>Form1 finds Setting.config from a path relative to the root folder, so each test
    ''' runs from / as the start command does.</summary>
    Sub New()
        Directory.SetCurrentDirectory("/")
        File.Delete(Beside("xmlSetupDatabase.xml"))
        File.Delete(Beside("Tools", "xmlDatabase.xml"))
        If Directory.Exists(Beside("Database")) Then Directory.Delete(Beside("Database"), True)
        File.WriteAllText(Beside("Setting.config"), "<configuration><connectionStrings /></configuration>")
    End Sub

    Protected Shared Function Beside(ByVal ParamArray names As String()) As String
        Return Path.Combine({Application.StartupPath}.Concat(names).ToArray())
    End Function

    Protected Shared Sub PlaceDatabaseFiles()
        Directory.CreateDirectory(Beside("Database"))
        File.WriteAllText(Beside("Database", "sGKaraokeV21.mdf"), "")
        File.WriteAllText(Beside("Database", "sGKaraokeV21_log.ldf"), "")
    End Sub

    Protected Shared Function Constr(ByVal database As String) As String
        Return "Data Source=(local)\SQLEXPRESS;Initial Catalog=" & database & ";User ID= sa ;Password=;Connect Timeout=150;Integrated Security=True"
    End Function

    Protected Shared Function ReadConstr() As String
        Dim config As New XmlDocument()
        config.Load(Beside("Setting.config"))
        Dim node As XmlNode = config.SelectSingleNode("//connectionStrings/add[@name='constr']/@connectionString")
        Return If(node Is Nothing, Nothing, node.Value)
    End Function

    ''' <summary>Writes a table of one row, or none, the way Form1 writes its own files.</summary>
    Protected Shared Sub WriteTable(ByVal fileName As String, ByVal tableName As String, ByVal row As Dictionary(Of String, Object), Optional ByVal withRow As Boolean = True)
        Dim table As New DataTable(tableName)
        For Each column In row
            table.Columns.Add(column.Key, column.Value.GetType())
        Next
        If withRow Then table.Rows.Add(row.Values.ToArray())
        table.WriteXml(fileName, XmlWriteMode.WriteSchema)
    End Sub

    ''' <summary>
    ''' Presses the keys in the form's window as X delivers them (xdotool), then lets the form handle
    ''' them until done is true, or for five seconds at most.
    ''' </summary>
    Protected Shared Sub PressKeys(ByVal form As Form, ByVal keys As String, ByVal done As Func(Of Boolean))
        Dim xdotool As New ProcessStartInfo("xdotool", "key --window " & form.Handle.ToInt64() & " " & keys) With {.UseShellExecute = False, .RedirectStandardError = True}
        Using pressed As Process = Process.Start(xdotool)
            pressed.StandardError.ReadToEnd()
            pressed.WaitForExit()
        End Using
        Dim started As Date = Now
        While Not done() AndAlso (Now - started).TotalSeconds < 5
            Application.DoEvents()
            Thread.Sleep(20)
        End While
    End Sub

    ''' <summary>
    ''' Runs the form's message loop as the program does and calls step once the form is shown. The
    ''' form must close by itself or through step: a form still open after a minute is closed and
    ''' fails the test.
    ''' </summary>
    Protected Shared Function Show(ByVal form As Form1, Optional ByVal [step] As Action(Of Form1) = Nothing) As List(Of String)
        Dim boxes As New List(Of String)
        Dim textField As FieldInfo = GetType(MessageBox).GetNestedType("MessageBoxForm", BindingFlags.NonPublic).GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim started As Date = Now
        Dim stuck As Boolean = False
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(open) open.GetType().DeclaringType Is GetType(MessageBox)).ToList()
                                       boxes.Add(box.Text & ": " & CStr(textField.GetValue(box)))
                                       box.Close()
                                   Next
                                   If Not stuck AndAlso (Now - started).TotalSeconds > 60 Then
                                       stuck = True
                                       form.Close()
                                   End If
                               End Sub
        If [step] IsNot Nothing Then AddHandler form.Shown, Sub() [step](form)
        timer.Start()
        Application.Run(form)
        timer.Dispose()
        Assert.False(stuck, "The window did not close.")
        Return boxes
    End Function
End Class
