''' <summary>
''' テスト用の補助：例題ファイルの複写、結果ファイルの濃度表の読み込み、非公開ハンドラーの呼び出し
''' </summary>
Module TestUtil

    ''' <summary>
    ''' This is the examples folder four levels above the test output folder.
    ''' </summary>
    Public ReadOnly ExampleDir As String = Path.GetFullPath(Path.Combine(TestContext.CurrentContext.TestDirectory, "../../../../examples"))

    ''' <summary>例題を新しい一時フォルダへ複写し、そのパスを返す</summary>
    Public Function CopyExample(ByVal name As String) As String
        ' Each copy gets a new folder named with a 32-digit GUID, so results written beside the
        ' copy never meet another test's files.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "d3dtest_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim dest As String = Path.Combine(dir, name)
        File.Copy(Path.Combine(ExampleDir, name), dest)
        Return dest
    End Function

    ''' <summary>例題を読み込み、Fm, DirOpen, Fy を画面と同じように設定する</summary>
    Public Sub LoadExample(ByVal name As String)
        Diff3DDat0.FilesSet(CopyExample(name))
        DfileInputU(Fm)
    End Sub

    ''' <summary>結果ファイルの n 番目（0 から）の「＜節点番号、濃度＞」の表</summary>
    Public Function ConcTable(ByVal rep As String, ByVal n As Integer) As Double()
        Dim lines() As String = File.ReadAllLines(rep)
        Dim c As New List(Of Double)
        Dim i, k As Integer
        k = -1
        For i = 0 To lines.Length - 1
            If lines(i) = "＜節点番号、濃度＞" Then
                k = k + 1
                ' Tables are counted from 0. On the nth table, c starts with a 0 so that node i
                ' lands at c(i), and line i + c.Count is always the next one to read.
                If k = n Then
                    c.Add(0)
                    ' Rows are read while they contain a comma and do not start with "-", the
                    ' separator line, and the value is the second field. A file with fewer than n
                    ' + 1 tables gives Nothing.
                    Do While i + c.Count < lines.Length AndAlso lines(i + c.Count).Contains(",") AndAlso Not lines(i + c.Count).StartsWith("-")
                        c.Add(Val(lines(i + c.Count).Split(","c)(1)))
                    Loop
                    Return c.ToArray()
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' 前の画面のボタンで開かれた型 T の画面のうち最後のもの（Load の中で閉じた画面は Mono では閉じた後も
    ''' 一覧に残るので除く）
    ''' </summary>
    Public Function Opened(Of T As Form)() As T
        For Each f As Form In Application.OpenForms
            ' The last undisposed match in OpenForms order wins, and no match gives Nothing.
            If TypeOf f Is T AndAlso Not f.IsDisposed Then Opened = DirectCast(f, T)
        Next
    End Function

    ''' <summary>画面の非公開メソッドを呼ぶ（ボタンのハンドラーなど）</summary>
    Public Function CallPrivate(ByVal target As Object, ByVal name As String, ParamArray args() As Object) As Object
        ' Public and non-public instance methods are both searched, so any handler can be called
        ' by name.
        Dim m = target.GetType().GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
        ' A two-parameter handler called with no arguments gets the target itself as sender and
        ' EventArgs.Empty.
        If args.Length = 0 AndAlso m.GetParameters().Length = 2 Then args = New Object() {target, EventArgs.Empty}
        Return m.Invoke(target, args)
    End Function

End Module
