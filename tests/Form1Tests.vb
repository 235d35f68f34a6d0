Imports System.IO
Imports System.Reflection
Imports Xunit

'Form1 を作るテストはこのクラスにまとめる(Mono の Windows Forms は並列で落ちる)
Public Class Form1Tests

    Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static

    Private Shared Function TempFile(ByVal content As String) As String
        Dim path As String = System.IO.Path.GetTempFileName()
        File.WriteAllText(path, content)
        Return path
    End Function

    <Fact>
    Public Sub CryptFile_EncryptsWithMd5Rc4Key()
        Dim inFile As String = TempFile("KSDX test data" & vbCrLf)
        Dim outFile As String = System.IO.Path.GetTempFileName()
        ' The arguments are passed in order: input path, output path, the mode string and a
        ' Boolean flag.
        Dim cryptFile As MethodInfo = GetType(ksdx.Form1).GetMethod("CryptFile", Flags)
        Assert.True(CBool(cryptFile.Invoke(Nothing, New Object() {inFile, outFile, "暗号化", False})))
        ' BitConverter gives dash-separated uppercase pairs, so removing the dashes yields plain
        ' hex. The 16-byte input "KSDX test data" plus CRLF gives 32 hex digits, the same length,
        ' since RC4 adds no padding.
        Assert.Equal("1ED104E5A87858B57EECC281818BE039", BitConverter.ToString(File.ReadAllBytes(outFile)).Replace("-", ""))

        '入力ファイルがなければ例外でなく False
        File.Delete(inFile)
        Assert.False(CBool(cryptFile.Invoke(Nothing, New Object() {inFile, outFile, "暗号化", False})))
    End Sub

    '1 行のファイルは er = 0 で値を読み、改行だけなら er = 1
    <Theory>
    <InlineData("ksdxPASSGet", "KSDXpw", "password")>
    <InlineData("ksdxINIGet", "DMini", "outFileName")>
    Public Sub ReadsOneLineFile(ByVal method As String, ByVal pathField As String, ByVal valueField As String)
        Using f As New ksdx.Form1
            ' The argument goes in an array because Invoke copies the ByRef result back into
            ' args(0). Starting at -1 shows the call really wrote the 0.
            Dim args As Object() = {-1S}
            GetType(ksdx.Form1).GetField(pathField, Flags).SetValue(f, TempFile("KSDXout.KSDX" & vbCrLf))
            GetType(ksdx.Form1).GetMethod(method).Invoke(f, args)
            Assert.Equal(0S, args(0))
            Assert.Equal("KSDXout.KSDX", GetType(ksdx.Form1).GetField(valueField, Flags).GetValue(f))

            ' The same args array, now holding 0, is reused, so the expected 1 can only come from
            ' the second call.
            GetType(ksdx.Form1).GetField(pathField, Flags).SetValue(f, TempFile(vbCrLf))
            GetType(ksdx.Form1).GetMethod(method).Invoke(f, args)
            Assert.Equal(1S, args(0))
        End Using
    End Sub

End Class
