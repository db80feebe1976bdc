Imports System.Security.Cryptography
Imports System.Text
Imports System.IO
Imports System.Security

Public Class Enkripcija

    ''' <summary>
    ''' Najbolji način zaštite šifre od krađe je podijeliti je na dva dijela - bitno 
    ''' je da nije jednostavno naći ta dva dijela ili ih lako ``složiti`` ili pak 
    ''' zaključiti kojim se postupcima dolazi do njih. Isto tako bitno je  autorizirati 
    ''' proces dolaska do tih dijelova, tj. dozvoliti pristup klijentima koji ``znaju`` 
    ''' što zapravo traže, a blokirati sve one koji nisu ``upućeni`` u to što traže 
    ''' (npr. malware).
    ''' </summary>
    ''' <remarks>
    ''' Drugi dio šifre u 'interesu' nam je držati unutar interne enkripcije jer nam treba 
    ''' šifra koju ni korisnici aplikacije a ni nitko tko bi je slučajno otkrio znade. 
    ''' Namjera je bila dio šifre smjestiti u aplikaciju nakon kompajliranja, u .exe, ali 
    ''' to se pokazalo kao tehnički teško izvedivo.</remarks>
    Private Shared _Pwd As SecureString = Nothing
    ''' <summary>
    ''' Shared, so every instance uses one password and salt, and each constructor replaces them for
    ''' all existing instances.
    ''' </summary>
    Private Shared _Salt As Byte() = Nothing


    Public Sub New()
        _Pwd = New SecureString
        _Salt = Encoding.UTF8.GetBytes("SALT_PLACEHOLDER")

        For Each c As Char In "PASSWORD_PLACEHOLDER"
            _Pwd.AppendChar(c)
        Next
    End Sub


    Public Sub New(ByVal argPwd As String, ByVal argSol As Byte())
        _Pwd = New SecureString

        For Each c As Char In argPwd
            _Pwd.AppendChar(c)
        Next

        _Salt = argSol
    End Sub

    ''' <summary>
    ''' Dekriptira prevedeni tekst (encrypted text). Ako je cipherText prazan string, string
    ''' se vraća ISTI bez enkripcije.
    ''' </summary>
    ''' <param name="cipherText">Enkriptirani tekst (encrypted text) za dekriptiranje.</param>
    ''' <returns>Dekriptirani tekst (decrypted text).</returns>
    ''' <remarks></remarks>
    Friend Function Decrypt(ByVal cipherText As String) As String
        Dim s As String
        Try
            If Not String.IsNullOrEmpty(cipherText) Then
                ' pad with the BASE64 padding character (=)
                ' Actually, BASE64 decode does not rely on padding, the only thing it needs to 
                ' know is when to STOP decoding. However, presence of non-BASE64 characters
                ' IS a problem. That is why their number needs to be divisible by 4. Lets see:
                Dim cipherTextbug As String = String.Empty
                ' Pads the length to a multiple of 4, e.g. 10 chars get "==" and become 12. A
                ' length with remainder 1 gets "===", which FromBase64String rejects, so the
                ' result ends as Nothing.
                If cipherText.Length Mod 4 = 0 Then cipherTextbug = cipherText Else cipherTextbug = (cipherText & "".PadLeft(4 - cipherText.Length Mod 4, "="c))
                Dim cipherData As Byte() = Convert.FromBase64String(cipherTextbug)
                ' Key and IV must come from one Rfc2898DeriveBytes in the same order as in
                ' Encrypt: the first 32 bytes are the key and the next 16 the IV. Changing the
                ' order, the password or the salt makes older ciphertext unreadable.
                Dim pdb As New Rfc2898DeriveBytes(New Net.NetworkCredential(String.Empty, _Pwd).Password, _Salt)
                ' If the inner Decrypt fails it returns Nothing, GetString then throws, and the
                ' Catch turns that into Nothing.
                Dim decryptedData As Byte() = Decrypt(cipherData, pdb.GetBytes(32), pdb.GetBytes(16))
                ' Must stay Encoding.Unicode to match the bytes Encrypt produced.
                s = Encoding.Unicode.GetString(decryptedData)
            Else
                s = String.Empty
            End If

        Catch ex As Exception
            ' Callers tell failure (Nothing) apart from empty input (String.Empty).
            s = Nothing

            '' no standard application logging here because to log you need a string as a parameter
            '' and to call the Log() method you need to build the string that you are passing
            '' and HERE YOU ARE AT THE BEGINING OF THIS JOURNEY! you do not have one!
        End Try

        Return s
    End Function
    Private Function Decrypt(ByVal cipherData As Byte(), ByVal Key As Byte(), ByVal IV As Byte()) As Byte()
        Dim ms As New MemoryStream
        Dim cs As CryptoStream = Nothing

        Try

            Dim alg As Rijndael = Rijndael.Create()
            alg.Key = Key
            alg.IV = IV

            cs = New CryptoStream(ms, alg.CreateDecryptor(), CryptoStreamMode.Write)

            cs.Write(cipherData, 0, cipherData.Length)
            ' Writes the final padded block; without it the output is cut short. A wrong key
            ' usually fails here on padding.
            cs.FlushFinalBlock()

            cs.Dispose()

            ' MemoryStream.ToArray still works after the CryptoStream has closed it.
            Return ms.ToArray
        Catch ex As Exception
            '' standadrd logging is not possible as you need a string to Log()
            Return Nothing
        Finally
            cs.Close()
        End Try
    End Function

    ''' <summary>
    ''' Enkriptira običan tekst (plain text). Ako je clearText prazan string, vratiti
    ''' će isti tekst bez enkripcije
    ''' </summary>
    ''' <param name="clearText">Tekst za enkriptiranje</param>
    ''' <returns>Enkriptirani tekst (encrypted text)</returns>
    ''' <remarks></remarks>
    Public Function Encrypt(ByVal clearText As String) As String
        Dim s As String
        Try
            ' In VB, Nothing compares equal to String.Empty, so Nothing also returns String.Empty.
            If clearText <> String.Empty Then
                Dim clearData As Byte() = Encoding.Unicode.GetBytes(clearText)
                Dim pdb As New Rfc2898DeriveBytes(New Net.NetworkCredential(String.Empty, _Pwd).Password, _Salt)
                Dim encryptedData As Byte() = Encrypt(clearData, pdb.GetBytes(32), pdb.GetBytes(16))
                s = Convert.ToBase64String(encryptedData)
            Else
                s = String.Empty
            End If
        Catch ex As Exception
            s = Nothing

            '' no standard application logging here because to log you need a string as a parameter
            '' and to call the Log() method you need to build the string that you are passing
            '' and HERE YOU ARE AT THE BEGINING OF THIS JOURNEY! you do not have one!
        End Try

        Return s
    End Function
    Private Function Encrypt(ByVal clearData As Byte(), ByVal Key As Byte(), ByVal IV As Byte()) As Byte()
        Dim ms As New MemoryStream
        Dim cs As CryptoStream = Nothing

        Try
            Dim alg As Rijndael = Rijndael.Create()
            alg.Key = Key
            alg.IV = IV

            cs = New CryptoStream(ms, alg.CreateEncryptor(), CryptoStreamMode.Write)

            cs.Write(clearData, 0, clearData.Length)
            cs.FlushFinalBlock()

            cs.Dispose()

            Return ms.ToArray
        Catch ex As Exception
            '' klasično logiranje ovdje ne može jer Log() očekuje string (a ovdje sam u 
            '' začetku svega i nemam string. 
            Return Nothing
        Finally
            cs.Close()
        End Try
    End Function

    ''' <summary>
    ''' Prints how padded strings of growing length decode for character codes from "A" up to 255. A
    ''' string that fails to decode leaves cipherData empty and shows length 0.
    ''' </summary>
    Private Sub TestEncription()
        Dim baseCharacterSet As String = String.Empty
        Dim cipherText As String = String.Empty ' for BASE64 padding bug fix
        Dim cipherData As Byte()
        Dim c As Integer = Asc("A"c)
        Do
            baseCharacterSet &= Chr(c)
            If baseCharacterSet.Length Mod 4 = 0 Then cipherText = baseCharacterSet Else cipherText = (baseCharacterSet & "".PadLeft(4 - baseCharacterSet.Length Mod 4, "="c))
            cipherData = New Byte() {}
            Try
                cipherData = Convert.FromBase64String(cipherText)
            Catch ex As Exception
            End Try
            Debug.WriteLine(String.Format("{0}<<<>>>{1} ,  {2}", cipherText.Length.ToString.PadRight(10), "  " & cipherText.PadRight(20), cipherData.Length.ToString))
            c += 1
        Loop While c <= 255
    End Sub

End Class
