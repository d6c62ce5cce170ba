Imports System.Data.OleDb
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Security.Cryptography
Imports System.Security.Cryptography.DESCryptoServiceProvider
Imports System.Security.Cryptography.MD5
Imports System.Security.Cryptography.TripleDESCryptoServiceProvider
Imports System.Security.Cryptography.SHA256Managed
Imports System.Math
Imports System.Web.HttpRequest

Namespace WELMENIX
Partial Public Class PDMasterFunctions
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Handles one table per call: the first whose marker in the shop setup is 1 or more. Returns
    ''' False only when no marker is 1 or more, meaning every table is finished.
    ''' </summary>
    Public Function dorecrypt(fmaxno As Integer) As Boolean
        OpenSetupDataReader("setup", "AlbeTo")
        Dim maxno1 As Integer = CInt(ReadDataN("maxno1"))
        Dim maxno2 As Integer = CInt(ReadDataN("maxno2"))
        Dim maxno3 As Integer = CInt(ReadDataN("maxno3"))
        Dim maxno4 As Integer = CInt(ReadDataN("maxno4"))
        Dim maxusers As Integer = CInt(ReadDataN("maxusers"))
        Dim hold1 As Integer = CInt(ReadDataN("hold1"))
        Dim hold2 As Integer = CInt(ReadDataN("hold2"))
        Dim hold3 As Integer = CInt(ReadDataN("hold3"))
        Dim hold4 As Integer = CInt(ReadDataN("hold4"))
        Dim holduser As Integer = CInt(ReadDataN("holduser"))
        tempcryptpass = ReadData("tempcryptpass")
        CloseData()
        Dim fieldname As String
        Dim maxno As Integer
        Dim tablename As String
        Dim holdnew As Integer
        Dim maxkey As String
        Dim holdkey As String
        If maxno1 >= 1 Then
            tablename = "orders"
            fieldname = "cardno1"
            maxno = maxno1
            maxkey = "maxno1"
            holdkey = "hold1"
            holdnew = hold1
        ElseIf maxno2 >= 1 Then
            tablename = "woorders"
            fieldname = "cardno1"
            maxno = maxno2
            maxkey = "maxno2"
            holdkey = "hold2"
            holdnew = hold2
        ElseIf maxno3 >= 1 Then
            tablename = "gwebdata"
            fieldname = "cardno1"
            maxno = maxno3
            maxkey = "maxno3"
            ' The gwebdata table keeps its count under holduser and the Customers table under
            ' hold4, so the key names do not follow the table order.
            holdkey = "holduser"
            holdnew = holduser
        ElseIf maxno4 >= 1 Then
            tablename = "users"
            fieldname = "userpass"
            maxno = maxno4
            maxkey = "maxno4"
            holdkey = "hold3"
            holdnew = hold3
        ElseIf maxusers >= 1 Then
            tablename = "Customers"
            fieldname = "EncryptedCreditCard"
            maxno = maxusers
            maxkey = "maxusers"
            holdkey = "hold4"
            holdnew = hold4
        Else
            dorecrypt = False
            Exit Function
        End If
        Dim sql As String
        If fieldname = "cardno1" Then
            ' The saved marker comes from the last row processed, so every query orders by recno.
            sql = "select * from " & tablename & " where recno>=" & maxno & " and cardno1<>'' order by recno"
        ElseIf fieldname = "userpass" Then
            sql = "select * from " & tablename & " where recno>=" & maxno & " order by recno"
        Else
            sql = "select recno," & fieldname & " from " & tablename & " where recno>=" & maxno & " and " & fieldname & "<>'' order by recno"
        End If
        Dim carddata As New DataSet()
        FillDataSet(carddata, sql, "cards")
        Dim maxi As Integer = carddata.Tables(0).Rows.Count
        If maxi > fmaxno Then maxi = fmaxno
        Dim randomgen As Random = New Random()
        Dim datno As Integer = 0
        Dim cardnum As String
        Dim s As String
        Dim i As Integer
        For i = 0 To maxi - 1
            ' Reset for every row so that decoding runs with the flag at "no". It is switched to
            ' "yes" only after the stored value has been read.
            usetempcryptpass = "no"
            If fieldname = "cardno1" Or fieldname = "userpass" Then
                datno = CInt(checkNullN(carddata.Tables(0).Rows(i)("recno")))
                ' A value in the "text" column takes precedence over the plain column.
                cardnum = carddata.Tables(0).Rows(i)(fieldname & "text") & ""
                If cardnum <> "" Then
                    cardnum = DecryptTripleDES(carddata.Tables(0).Rows(i)(fieldname & "text"))
                Else
                    cardnum = carddata.Tables(0).Rows(i)(fieldname) & ""
                    If cardnum <> "" Then cardnum = pdcrypt(carddata.Tables(0).Rows(i)(fieldname))
                End If
                usetempcryptpass = "yes"
                ' Rows with an empty value or no recno are not rewritten, but they still count
                ' toward holdnew and the batch size.
                If Len(cardnum) > 0 And datno > 0 Then
                    Dim sqlstr, sqlstr1, cardfld, hashfld As String
                    If fieldname = "cardno1" Then
                        If passtype = "up" Then
                            ' Next's upper bound is exclusive, so the salt is 1 to 8999999. The
                            ' salt is stored in passtype, and only the hash is kept. For example,
                            ' s = "4821337" writes passtype='4821337'.
                            s = randomgen.Next(1, 9000000) & ""
                            sqlstr = ""
                            cardfld = ""
                            hashfld = FormatSqlText(sha256hash(s, cardnum))
                            sqlstr1 = s
                        Else
                            ' Exactly one of cardno1 and cardnoaes is filled, and the other is
                            ' cleared.
                            If crypttype = "TripleDES" Then
                                sqlstr = ""
                                cardfld = FixcryptAP(EncryptTripleDES(cardnum))
                                hashfld = ""
                                sqlstr1 = "MD5"
                            Else
                                sqlstr = FixcryptAP(pdcrypt(cardnum))
                                cardfld = ""
                                hashfld = ""
                                sqlstr1 = "MD5"
                            End If
                        End If
                        If dbtype = "sqlserver" Then
                            sql = "update " & tablename & " set cardno1='" & sqlstr & "',cardno1text='" & cardfld & "',cardnohash='" & hashfld & "',passtype='" & sqlstr1 & "' where recno=" & datno
                        Else
                            sql = "update " & tablename & " set cardno1='" & sqlstr & "',cardno1text='" & cardfld & "',cardnohash='" & hashfld & "',passtype='" & sqlstr1 & "' where recno=" & datno
                        End If
                    Else
                        If crypttype = "TripleDES" Then
                            sqlstr = ""
                            cardfld = FixcryptAP(EncryptTripleDES(cardnum))
                        Else
                            sqlstr = FixcryptAP(pdcrypt(cardnum))
                            cardfld = ""
                        End If
                        If dbtype = "sqlserver" Then
                            sql = "update " & tablename & " set userpass='" & sqlstr & "',userpasstext='" & cardfld & "' where recno=" & datno
                        Else
                            sql = "update " & tablename & " set userpass='" & sqlstr & "',userpasstext='" & cardfld & "' where recno=" & datno
                        End If
                    End If
                    sqlexecute(sql)
                End If
            Else
                ' pdcrypt both decodes the stored value and, with the flag at "yes", encodes it
                ' again.
                cardnum = pdcrypt(carddata.Tables(0).Rows(i)(fieldname))
                datno = CInt(checkNullN(carddata.Tables(0).Rows(i)("recno")))
                usetempcryptpass = "yes"
                Dim tempstr As String
                Dim tempstr2 As String
                tempstr2 = pdcrypt(cardnum)
                tempstr = FixcryptAP(tempstr2)
                If dbtype = "sqlserver" Then
                    sql = "update " & tablename & " set " & fieldname & "='" & tempstr & "' where recno=" & datno
                ElseIf dbtype = "msaccess" Then
                    sql = "update " & tablename & " set " & fieldname & "='" & tempstr & "' where recno=" & datno
                Else
                    sql = "update " & tablename & " set " & fieldname & "='" & tempstr & "' where recno=" & datno
                End If
                sqlexecute(sql)
            End If
            ' Reports the first row of the batch only.
            If i = 0 Then formerror = "in table : " & tablename & " last changed recno:" & datno & "<br>"
            ' For example, hold1 = 40 and a batch of 25 rows saves hold1 = 65.
            holdnew += 1
        Next i
        If carddata.Tables(0).Rows.Count = 0 Then
            OpenSetupDataWriter("setup", "AlbeTo")
            AddData(maxkey, 0, "a")
            SaveData()
            dorecrypt = True
        Else
            OpenSetupDataWriter("setup", "AlbeTo")
            ' The next call selects from recno >= datno + 1.
            AddData(maxkey, datno + 1, "a")
            AddData(holdkey, holdnew, "a")
            SaveData()
            dorecrypt = True
        End If
    End Function

End Class
End Namespace
