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
        Dim r As Object = GetType(ksdx.Form1).GetMethod("CryptFile", Flags).Invoke(Nothing, New Object() {inFile, outFile, "暗号化", False})
        Assert.True(CBool(r))
        Assert.Equal("1ED104E5A87858B57EECC281818BE039", BitConverter.ToString(File.ReadAllBytes(outFile)).Replace("-", ""))
    End Sub

    <Fact>
    Public Sub ksdxPASSGet_ReadsPasswordLine()
        Using f As New ksdx.Form1
            Dim er As Short = -1
            GetType(ksdx.Form1).GetField("KSDKpw", Flags).SetValue(f, TempFile("himitsu" & vbCrLf))
            f.ksdxPASSGet(er)
            Assert.Equal(0S, er)
            Assert.Equal("himitsu", GetType(ksdx.Form1).GetField("password", Flags).GetValue(f))

            GetType(ksdx.Form1).GetField("KSDKpw", Flags).SetValue(f, TempFile(vbCrLf))
            f.ksdxPASSGet(er)
            Assert.Equal(1S, er)
        End Using
    End Sub

    <Fact>
    Public Sub ksdxINIGet_ReadsOutputName()
        Using f As New ksdx.Form1
            Dim er As Short = -1
            GetType(ksdx.Form1).GetField("DMini", Flags).SetValue(f, TempFile("KSDXout.KSDX" & vbCrLf))
            f.ksdxINIGet(er)
            Assert.Equal(0S, er)
            Assert.Equal("KSDXout.KSDX", GetType(ksdx.Form1).GetField("outFileName", Flags).GetValue(f))

            GetType(ksdx.Form1).GetField("DMini", Flags).SetValue(f, TempFile(vbCrLf))
            f.ksdxINIGet(er)
            Assert.Equal(1S, er)
        End Using
    End Sub

End Class
