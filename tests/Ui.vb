' Test helpers: one UI thread for every form, answers to modal dialogs, and the pack folder, which is
' the folder the runner starts from (Application.StartupPath), on the case-insensitive drive.
Friend Module Ui
    Private host As Form
    ' What the modal dialogs said: "msg: <texts>" for a message box, "error: <message>" for the
    ' error dialog, which is answered with Ignorieren.
    Public Seen As New List(Of String)
    ' The answer to the next message boxes.
    Public Answer As DialogResult = DialogResult.Yes

    Public ReadOnly Property Pack As String
        Get
            Return Application.StartupPath
        End Get
    End Property

    Public Sub Run(ByVal work As Action)
        If host Is Nothing Then
            Dim ready As New Threading.ManualResetEvent(False)
            Dim t As New Threading.Thread(Sub()
                                              host = New Form
                                              Dim h As IntPtr = host.Handle
                                              Dim tick As New Timer With {.Interval = 100}
                                              AddHandler tick.Tick, AddressOf AnswerDialogs
                                              tick.Start()
                                              ready.Set()
                                              Application.Run()
                                          End Sub)
            t.SetApartmentState(Threading.ApartmentState.STA)
            t.IsBackground = True
            t.Start()
            ready.WaitOne()
        End If
        Dim failure As Exception = Nothing
        host.Invoke(Sub()
                        Try
                            work()
                        Catch ex As Exception
                            failure = ex
                        End Try
                    End Sub)
        If failure IsNot Nothing Then Throw New Exception(failure.Message, failure)
    End Sub

    Private Sub AnswerDialogs(ByVal sender As Object, ByVal e As EventArgs)
        For Each f As Form In New List(Of Form)(Application.OpenForms.Cast(Of Form)())
            If Not f.Visible OrElse Not f.Modal Then Continue For
            If f.GetType.Name = "errorhandling" Then
                Seen.Add("error: " & f.Controls("TextBox1").Text)
                Console.WriteLine(Seen(Seen.Count - 1))
                CType(f.Controls("Button2"), Button).PerformClick()
            ElseIf f.GetType.Name.Contains("MessageBox") Then
                Dim texts As String = f.Text
                For Each fi As Reflection.FieldInfo In f.GetType.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                    If fi.FieldType Is GetType(String) Then texts &= " " & CStr(fi.GetValue(f))
                Next
                Seen.Add("msg: " & texts)
                f.DialogResult = Answer
            Else
                f.DialogResult = DialogResult.Cancel
            End If
        Next
    End Sub

    ' Calls a private member of obj (a form or a module's type).
    Public Function CallPrivate(ByVal obj As Object, ByVal name As String, ParamArray args() As Object) As Object
        Dim t As Type = If(TypeOf obj Is Type, CType(obj, Type), obj.GetType)
        Dim m As Reflection.MethodInfo = t.GetMethod(name, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public)
        Try
            Return m.Invoke(If(TypeOf obj Is Type, Nothing, obj), args)
        Catch ex As Reflection.TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ' Writes text (lines joined with CRLF) to a path below the pack folder, making its folders.
    Public Sub Put(ByVal relative As String, ParamArray lines() As String)
        Dim full As String = Path.Combine(Pack, relative.Replace("\", "/"))
        Directory.CreateDirectory(Path.GetDirectoryName(full))
        File.WriteAllText(full, Join(lines, vbCrLf) & vbCrLf)
    End Sub

    ' A file's text below the pack folder, without CR and byte order mark.
    Public Function Read(ByVal relative As String) As String
        Return File.ReadAllText(Path.Combine(Pack, relative.Replace("\", "/"))).Replace(vbCr, "").TrimStart(ChrW(&HFEFF))
    End Function

    ' The MD5 of a file below the pack folder, or of one given by its full path.
    Public Function Md5(ByVal relative As String) As String
        Using s As Stream = File.OpenRead(Path.Combine(Pack, relative.Replace("\", "/")))
            Return BitConverter.ToString(Security.Cryptography.MD5.Create().ComputeHash(s)).Replace("-", "").ToLower()
        End Using
    End Function

    ' Removes a folder below the pack folder if it is there.
    Public Sub Clear(ByVal relative As String)
        Dim full As String = Path.Combine(Pack, relative.Replace("\", "/"))
        If Directory.Exists(full) Then Directory.Delete(full, True)
    End Sub
End Module
