Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Convert
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web
Namespace WELMENIX
Partial Public Class PDMasterFunctions
	Inherits System.Web.UI.Page
	Public Sub closedb_ODBC()
		If Not IsNothing(dbconn) Then
			If Not dbconn.State = ConnectionState.Closed Then dbconn.Close()
		End If
	End Sub
	Public Sub closedb_OLEDB()
		If Not IsNothing(dbconn2) Then
			If Not dbconn2.State = ConnectionState.Closed Then dbconn2.Close()
		End If
	End Sub
	Public Sub closedb_SQL()
		If Not IsNothing(dbconn3) Then
			If Not dbconn3.State = ConnectionState.Closed Then dbconn3.Close()
		End If
	End Sub
	Public Function getWebConfigSetting(ByVal strin As String) As String
		Dim myreturn As String = ""
		myreturn = System.Configuration.ConfigurationManager.AppSettings(strin) + ""
		Return myreturn
	End Function
	Public Function checkNull(ByVal xstrin) As String
		Dim myreturn As String = ""
		myreturn = xstrin & ""
		Return myreturn
	End Function
	Public Function checkNullN(ByVal nstrin) As Double
		Dim myreturn As Double = 0
		If IsDBNull(nstrin) Then
			myreturn = 0
		Else
			myreturn = CType(nstrin, Double)
		End If
		Return myreturn
	End Function
	Public Sub setPDshopculture()
		Dim checkculture As String = checkNull(getWebConfigSetting("pdshopculture"))
		If checkculture = "not-set" Then
			'do nothing
		ElseIf skipnumfmt = "true" Then
			If checkculture = "" Then checkculture = "en-US"
			Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(checkculture)
		Else
			If checkculture = "" Then
				'do nothing
			Else
				Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(checkculture)
			End If
		End If
	End Sub
	Public Function pdcrypt(ByRef thestr) As String
		Dim mycryptpass As String
		If usetempcryptpass = "yes" Then
			mycryptpass = tempcryptpass
		Else
			mycryptpass = getWebConfigSetting("pdshopcryptpass")
		End If
		Dim myreturn As String = ""
		Dim s(255) As Integer
		Dim k(255) As Integer
		Dim a As Integer
		Dim b As Integer
		Dim temp As String
		Dim i, j As Integer
		Dim inputPassword As String
		Dim cipherBy As String
		Dim cipherIn As String
		If IsDBNull(thestr) Then
			myreturn = ""
		ElseIf thestr = "" Then
			myreturn = ""
		ElseIf Len(mycryptpass) = 0 Then
			myreturn = thestr
		Else
			myreturn = ""
			inputPassword = mycryptpass
			a = Len(inputPassword)
			For i = 0 To 255
				k(i) = Asc(Mid(inputPassword, (i Mod a) + 1, 1))
			Next
			For i = 0 To 255
				s(i) = i
			Next
			j = 0
			For i = 0 To 255
				j = (j + s(i) + k(i)) Mod 256
				temp = s(i)
				s(i) = s(j)
				s(j) = temp
			Next
			i = 0
			j = 0
			For b = 1 To Len(thestr)
				i = (i + 1) Mod 256
				j = (j + s(i)) Mod 256
				temp = s(i)
				s(i) = s(j)
				s(j) = temp
				a = (s(i) + s(j)) Mod 256
				cipherBy = s(a)
				cipherIn = Asc(Mid(CStr(thestr), b, 1)) Xor cipherBy
				myreturn = myreturn + Chr(cipherIn)
			Next
		End If
		Return myreturn
	End Function
	Public Function EncryptTripleDES(ByVal Plaintext As String) As String
		Dim mycryptpass As String
		If usetempcryptpass = "yes" Then
			mycryptpass = tempcryptpass
		Else
			mycryptpass = getWebConfigSetting("pdshopcryptpass")
		End If
		Dim myreturn As String = ""
		Dim DES As New TripleDESCryptoServiceProvider
		Dim MD5 As New MD5CryptoServiceProvider()
		DES.Key = MD5.ComputeHash(ASCIIEncoding.ASCII.GetBytes(mycryptpass))
		DES.Mode = CipherMode.ECB
		DES.Padding = PaddingMode.PKCS7
		Dim DESEncrypter As ICryptoTransform = DES.CreateEncryptor
		Dim Buffer As Byte() = Encoding.UTF8.GetBytes(Plaintext)
		Dim EncryptedValue As String = Convert.ToBase64String(DESEncrypter.TransformFinalBlock(Buffer, 0, Buffer.Length))

		myreturn = EncryptedValue
		Return myreturn
	End Function
	Public Function DecryptTripleDES(ByVal base64Text As String) As String
		Dim mycryptpass As String
		If usetempcryptpass = "yes" Then
			mycryptpass = tempcryptpass
		Else
			mycryptpass = getWebConfigSetting("pdshopcryptpass")
		End If
		Dim myreturn As String = ""
		Dim DES As New TripleDESCryptoServiceProvider
		Dim MD5 As New MD5CryptoServiceProvider
		DES.Key = MD5.ComputeHash(ASCIIEncoding.ASCII.GetBytes(mycryptpass))
		DES.Mode = CipherMode.ECB
		DES.Padding = PaddingMode.PKCS7
		Dim DESEncrypter As ICryptoTransform = DES.CreateDecryptor
		Dim Buffer As Byte()
		Dim decryptedValue As String
		Try
			Buffer = Convert.FromBase64String(base64Text)
		Catch ex As Exception
			Buffer = Nothing
			myreturn = ""
			Return myreturn
		End Try
		decryptedValue = Encoding.UTF8.GetString(DESEncrypter.TransformFinalBlock(Buffer, 0, Buffer.Length))
		myreturn = decryptedValue

		Return myreturn
	End Function
	Public Function sha256hash(ByVal spass As String, ByVal ssalt As String) As String
		Dim mydata As Byte()
		Dim SHAM As New System.Security.Cryptography.SHA256Managed
		Dim ByteConverter As New System.Text.UTF8Encoding
		Dim tempstr As String = ""
		Dim tempstr2 As String = spass + ssalt
		mydata = SHAM.ComputeHash(ByteConverter.GetBytes(CType(tempstr2, String)))
		For Each bits As Byte In mydata
			tempstr = tempstr + String.Format("{0:x2}", bits)
		Next
		sha256hash = tempstr
	End Function
	Public Function captchahash(ByVal strin As String) As String
		Dim mytemppass As String = getWebConfigSetting("pdshopcryptpass") + ""
		captchahash = md5hash("!" + mytemppass + strin)
	End Function
	Public Function captchahash_EncryptedValue(ByVal strin As String) As String
		Dim mytemppass As String = getWebConfigSetting("pdshopcryptpass") + ""
		captchahash_EncryptedValue = md5hash("!" + mytemppass + strin)
	End Function
	Public Sub browserNoCache()
		HttpContext.Current.Response.Expires = -1
		HttpContext.Current.Response.AddHeader("Pragma", "no-cache")
		HttpContext.Current.Response.AddHeader("cache-control", "no-cache,no-store,must-revalidate")
		HttpContext.Current.Response.CacheControl = "no-cache"
	End Sub
	Public Function md5hash(ByVal mdstrin As String) As String
		Dim mydata As Byte()
		Dim SHAM As New System.Security.Cryptography.MD5CryptoServiceProvider
		Dim ByteConverter As New System.Text.UTF8Encoding
		Dim tempstr As String = ""
		mydata = SHAM.ComputeHash(ByteConverter.GetBytes(CType(mdstrin, String)))
		For Each bits As Byte In mydata
			tempstr = tempstr + String.Format("{0:x2}", bits)
		Next
		md5hash = tempstr
	End Function
	Public Sub AddData_Encrypt(ByVal strina As String, ByVal strinb As Object)
		'Inputs: strinb (the string to encrypt)
		strinb = strinb & ""
		Dim saltbytes(3) As Byte
		Using randclass As RandomNumberGenerator = RandomNumberGenerator.Create()
			randclass.GetBytes(saltbytes)
		End Using
		If strina = "password" And passtype = "up" Then
			password_saltvalue = CType(1 + (BitConverter.ToUInt32(saltbytes, 0) Mod 8999999UI), String) + ""
			password_hashvalue = sha256hash(password_saltvalue, strinb)
			password_desvalue = ""
			other_encvalue = ""
			other_desvalue = ""
		ElseIf strina = "password" And crypttype = "TripleDES" Then
			password_saltvalue = "verified||"
			password_hashvalue = ""
			password_desvalue = EncryptTripleDES(strinb)
			other_encvalue = ""
			other_desvalue = ""
		ElseIf crypttype = "TripleDES" Then
			password_saltvalue = ""
			password_hashvalue = ""
			password_desvalue = ""
			other_encvalue = ""
			other_desvalue = EncryptTripleDES(strinb)
		Else
			password_saltvalue = "verified||"
			password_hashvalue = ""
			password_desvalue = ""
			other_encvalue = pdcrypt(strinb)
			other_desvalue = ""
		End If
	End Sub
	Public Function ReadData_Decrypt(ByVal fenc, ByVal fdes) As String
		fenc = checkNull(fenc)
		fdes = checkNull(fdes)
		Dim myreturn As String
		If Len(fdes) > 0 Then
			myreturn = DecryptTripleDES(fdes)
		Else
			myreturn = pdcrypt(fenc)
		End If
		ReadData_Decrypt = myreturn
	End Function
End Class
End Namespace
