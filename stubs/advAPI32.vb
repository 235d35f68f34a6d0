'advapi32.dll の CryptoAPI の代わり(スタブ)。Enhanced プロバイダと同じく MD5 と RC4 で動く
Imports Org.BouncyCastle.Crypto.Engines
Imports Org.BouncyCastle.Crypto.Parameters

Public Class advAPI32

    Public Enum ALG_ID
        CALG_MD5 = &H8003
        CALG_RC4 = &H6801
    End Enum

    'ハンドルごとのオブジェクト(プロバイダ、ハッシュ、キー)
    Private Shared objects As New Dictionary(Of IntPtr, Object)
    Private Shared lastHandle As Integer

    Private Shared Function NewHandle(ByVal obj As Object) As IntPtr
        lastHandle += 1
        objects(New IntPtr(lastHandle)) = obj
        Return New IntPtr(lastHandle)
    End Function

    ''' <summary>
    ''' The real call can fail (for example on a missing key container); this stub ignores the
    ''' container, provider type and flags, keeps the provider name as the handle's object and
    ''' always returns True.
    ''' </summary>
    Public Shared Function CryptAcquireContext(ByRef phProv As IntPtr, ByVal pszContainer As String, ByVal pszProvider As String, ByVal dwProvType As Integer, ByVal dwFlags As Integer) As Boolean
        phProv = NewHandle(pszProvider)
        Return True
    End Function

    Public Shared Function CryptCreateHash(ByVal hProv As IntPtr, ByVal Algid As ALG_ID, ByVal hKey As IntPtr, ByVal dwFlags As Integer, ByRef phHash As IntPtr) As Boolean
        If Algid <> ALG_ID.CALG_MD5 OrElse Not objects.ContainsKey(hProv) Then Return False
        phHash = NewHandle(New System.IO.MemoryStream)
        Return True
    End Function

    Public Shared Function CryptHashData(ByVal hHash As IntPtr, ByVal pbData As Byte(), ByVal dwDataLen As Integer, ByVal dwFlags As Integer) As Boolean
        Dim ms As System.IO.MemoryStream = TryCast(Lookup(hHash), System.IO.MemoryStream)
        If ms Is Nothing Then Return False
        ms.Write(pbData, 0, dwDataLen)
        Return True
    End Function

    'ハッシュした値の MD5 を 128 ビットの RC4 キーにする
    Public Shared Function CryptDeriveKey(ByVal hProv As IntPtr, ByVal Algid As ALG_ID, ByVal hBaseData As IntPtr, ByVal dwFlags As Integer, ByRef phKey As IntPtr) As Boolean
        Dim ms As System.IO.MemoryStream = TryCast(Lookup(hBaseData), System.IO.MemoryStream)
        If Algid <> ALG_ID.CALG_RC4 OrElse ms Is Nothing Then Return False
        Dim rc4 As New RC4Engine
        Using md5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
            rc4.Init(True, New KeyParameter(md5.ComputeHash(ms.ToArray())))
        End Using
        phKey = NewHandle(rc4)
        Return True
    End Function

    ''' <summary>
    ''' Final and dwBufLen are ignored here; the real call also hashes the plaintext into hHash when
    ''' one is given.
    ''' </summary>
    Public Shared Function CryptEncrypt(ByVal hKey As IntPtr, ByVal hHash As IntPtr, ByVal Final As Boolean, ByVal dwFlags As Integer, ByVal pbData As Byte(), ByRef pdwDataLen As Integer, ByVal dwBufLen As Integer) As Boolean
        Dim rc4 As RC4Engine = TryCast(Lookup(hKey), RC4Engine)
        If rc4 Is Nothing Then Return False
        rc4.ProcessBytes(pbData, 0, pdwDataLen, pbData, 0)
        Return True
    End Function

    'RC4 は暗号化も復号化も同じ
    Public Shared Function CryptDecrypt(ByVal hKey As IntPtr, ByVal hHash As IntPtr, ByVal Final As Boolean, ByVal dwFlags As Integer, ByVal pbData As Byte(), ByRef pdwDataLen As Integer) As Boolean
        Return CryptEncrypt(hKey, hHash, Final, dwFlags, pbData, pdwDataLen, pdwDataLen)
    End Function

    Public Shared Function CryptDestroyHash(ByVal hHash As IntPtr) As Boolean
        Return objects.Remove(hHash)
    End Function

    Public Shared Function CryptDestroyKey(ByVal hKey As IntPtr) As Boolean
        Return objects.Remove(hKey)
    End Function

    Public Shared Function CryptReleaseContext(ByVal hProv As IntPtr, ByVal dwFlags As Integer) As Boolean
        Return objects.Remove(hProv)
    End Function

    Private Shared Function Lookup(ByVal h As IntPtr) As Object
        Dim obj As Object = Nothing
        objects.TryGetValue(h, obj)
        Return obj
    End Function

End Class
