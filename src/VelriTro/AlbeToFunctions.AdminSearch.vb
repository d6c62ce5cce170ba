Imports App.Resources

Namespace VelriTro
    Partial Public Class AlbeToFunctions
        Inherits System.Web.UI.Page

        Function bindadminsearch() As DataView
            Dim perpage As Int32 = 50
            Dim currentpage As Integer
            Dim col1 As DataColumn
            Dim objDS As DataSet
            Dim endpage As Integer
            Dim firstrecord As Integer
            Dim startrow As Int32
            Dim pagecounter As Integer
            Dim lastrow As Integer
            Dim dv As DataView
            Dim customsql As String
            Dim customcountsql As String
            Dim byorder As String
            Dim stockfilter As String
            Dim sortorder As String
            Dim totalcount As Integer
            Dim tsearch As String
            Dim tcount As String
            Dim searchstring As String
            Dim searchstring2 As String
            Dim searchstring3 As String
            Dim searchtype As String
            Dim searchtype2 As String
            Dim searchtype3 As String
            Dim tshead As String
            Dim t0 As String
            Dim fieldset As Array
            Dim searchfield As String
            Dim searchfield2 As String
            Dim searchfield3 As String
            Dim displayfields As String
            Dim handlefields As ArrayList
            Dim handlevalues As ArrayList
            Dim searchmode As String
            Dim sortby As String
            Dim defaultsort As String
            Dim perpagetext As String
            Dim toptext As String
            Dim operator1 As String
            Dim operator2 As String
            Dim operator3 As String
            Dim querystring As String
            Dim uname As String
            Dim startpage As Integer
            Dim validsearch As String
            Dim headerset As Array
            Dim where1 As String
            Dim where2 As String = ""
            Dim where3 As String = ""
            Dim wordset As Object
            Dim wordcounter As Object
            Dim tpage As String
            Dim paginglinktext As String
            Dim tablecheck As String
            Dim fieldlist As Array
            Dim numberofpages As Double
            Dim lastpage As Integer
            Dim linkstart As String
            Dim linkend As String
            Dim headcounter As Integer
            Dim editpage As String
            Dim currentdataset As Integer
            Dim joinword As String
            Dim multiwhere As String
            Dim firstpage As Integer

            sortby = getrequest(StringTable.GetString(121343))
            sortorder = sortby
            uname = getrequest(StringTable.GetString(184162))
            searchfield = getrequest(StringTable.GetString(200326))
            searchstring = getrequest(StringTable.GetString(155427))
            searchtype = getrequest(StringTable.GetString(200337))
            operator1 = getrequest(StringTable.GetString(200354))
            searchmode = getrequest(StringTable.GetString(200367))
            searchfield2 = getrequest(StringTable.GetString(200386))
            searchstring2 = getrequest(StringTable.GetString(45376))
            searchtype2 = getrequest(StringTable.GetString(200399))
            operator2 = getrequest(StringTable.GetString(200418))
            searchfield3 = getrequest(StringTable.GetString(200433))
            searchstring3 = getrequest(StringTable.GetString(45387))
            searchtype3 = getrequest(StringTable.GetString(200446))
            operator3 = getrequest(StringTable.GetString(200465))
            perpagetext = getrequest(StringTable.GetString(200480))
            If IsNumeric(perpagetext) Then
                If Int(perpagetext) >= 1 Then
                    perpage = Int(perpagetext)
                End If
            End If

            customsql = ""
            customcountsql = ""
            If getrequest(StringTable.GetString(200495)) = StringTable.GetString(1408) Then
                searchfield = getrequest(uname & StringTable.GetString(200326))
                searchfield2 = getrequest(uname & StringTable.GetString(200386))
                searchstring2 = getrequest(uname & StringTable.GetString(45376))
                searchtype2 = getrequest(uname & StringTable.GetString(200399))
                operator2 = getrequest(uname & StringTable.GetString(200418))
                searchfield3 = getrequest(uname & StringTable.GetString(200433))
                searchstring3 = getrequest(uname & StringTable.GetString(45387))
                searchtype3 = getrequest(uname & StringTable.GetString(200446))
                operator3 = getrequest(uname & StringTable.GetString(200465))
            End If

            If getrequest(StringTable.GetString(200502)) = StringTable.GetString(1408) Then
                t0 = getrequest(StringTable.GetString(200525))
                fieldset = Split(t0, StringTable.GetString(9685))
                uname = fieldset(0) & ""
                searchfield = fieldset(1) & ""
                sortby = fieldset(2) & ""
                sortorder = sortby
            End If

            stockfilter = ""
            If uname = StringTable.GetString(200558) And (searchstring = StringTable.GetString(200573) Or searchstring = StringTable.GetString(200608)) Then
                If sortby = StringTable.GetString(85433) Then
                    byorder = StringTable.GetString(200637)
                ElseIf sortby = StringTable.GetString(85397) Then
                    byorder = StringTable.GetString(200686)
                ElseIf sortby = StringTable.GetString(111268) Then
                    byorder = StringTable.GetString(200743)
                ElseIf sortby = StringTable.GetString(200802) Then
                    byorder = StringTable.GetString(200815)
                Else
                    byorder = ""
                    sortby = ""
                End If
                If searchstring = StringTable.GetString(200573) Then
                    stockfilter = StringTable.GetString(200872) & oosthresh
                ElseIf searchstring = StringTable.GetString(200608) Then
                    stockfilter = StringTable.GetString(200971) & oosthresh
                End If
                customsql = StringTable.GetString(201068) & stockfilter & byorder
                customcountsql = StringTable.GetString(201612) & stockfilter
                searchfield = StringTable.GetString(201910)
            End If

            If InStr(searchfield, StringTable.GetString(2142)) > 0 Then
                headerset = Split(searchfield, StringTable.GetString(2142))
                searchfield = headerset(1)
                searchtype = headerset(0)
            End If

            validsearch = ""
            If uname = StringTable.GetString(46966) And LCase(Left(searchfield, 6)) = StringTable.GetString(108593) Then
                If searchstring = StringTable.GetString(155150) Then
                    validsearch = StringTable.GetString(1408)
                Else
                    OpenDataReader(StringTable.GetString(201987))
                    Do While ReadDataItem.Read()
                        If searchstring = ReadData(StringTable.GetString(202062)) Then
                            validsearch = StringTable.GetString(1408)
                        End If
                    Loop
                    CloseData()
                End If
                If validsearch <> StringTable.GetString(1408) Then
                    formerror = StringTable.GetString(202083)
                    Return Nothing
                End If
            Else
                searchstring = Trim(searchstring)
                searchstring = Replace(searchstring, StringTable.GetString(24408), "")
                searchstring = Replace(searchstring, StringTable.GetString(24327), "")
                searchstring = Replace(searchstring, StringTable.GetString(24349), StringTable.GetString(20465))
                searchstring = Replace(searchstring, StringTable.GetString(24840), "")
                searchstring = Replace(searchstring, StringTable.GetString(20468), "")
                searchstring = Replace(searchstring, StringTable.GetString(24837), "")
                searchstring = Replace(searchstring, StringTable.GetString(24849), "")
                searchstring = Replace(searchstring, StringTable.GetString(24846), "")
                searchstring = Replace(searchstring, StringTable.GetString(24324), "")
                searchstring = Replace(searchstring, StringTable.GetString(22148), "")
                searchstring = Replace(searchstring, StringTable.GetString(22151), "")
                searchstring2 = Trim(searchstring2)
                searchstring2 = Replace(searchstring2, StringTable.GetString(24408), "")
                searchstring2 = Replace(searchstring2, StringTable.GetString(24327), "")
                searchstring2 = Replace(searchstring2, StringTable.GetString(24349), StringTable.GetString(20465))
                searchstring2 = Replace(searchstring2, StringTable.GetString(24840), "")
                searchstring2 = Replace(searchstring2, StringTable.GetString(20468), "")
                searchstring2 = Replace(searchstring2, StringTable.GetString(24837), "")
                searchstring2 = Replace(searchstring2, StringTable.GetString(24849), "")
                searchstring2 = Replace(searchstring2, StringTable.GetString(24846), "")
                searchstring2 = Replace(searchstring2, StringTable.GetString(24324), "")
                searchstring2 = Replace(searchstring2, StringTable.GetString(22148), "")
                searchstring2 = Replace(searchstring2, StringTable.GetString(22151), "")
                searchstring3 = Trim(searchstring3)
                searchstring3 = Replace(searchstring3, StringTable.GetString(24408), "")
                searchstring3 = Replace(searchstring3, StringTable.GetString(24327), "")
                searchstring3 = Replace(searchstring3, StringTable.GetString(24349), StringTable.GetString(20465))
                searchstring3 = Replace(searchstring3, StringTable.GetString(24840), "")
                searchstring3 = Replace(searchstring3, StringTable.GetString(20468), "")
                searchstring3 = Replace(searchstring3, StringTable.GetString(24837), "")
                searchstring3 = Replace(searchstring3, StringTable.GetString(24849), "")
                searchstring3 = Replace(searchstring3, StringTable.GetString(24846), "")
                searchstring3 = Replace(searchstring3, StringTable.GetString(24324), "")
                searchstring3 = Replace(searchstring3, StringTable.GetString(22148), "")
                searchstring3 = Replace(searchstring3, StringTable.GetString(22151), "")
            End If

            If sortorder = "" Then
                defaultsort = StringTable.GetString(1408)
            End If
            If sortby <> "" Then
                tablecheck = LCase(sortby)
                tablecheck = Replace(tablecheck, StringTable.GetString(202122), "")
                tablecheck = Replace(tablecheck, StringTable.GetString(202131), "")
                If Not isdbfieldname(tablecheck) Then
                    formerror = StringTable.GetString(202142)
                    Return Nothing
                End If
                sortby = StringTable.GetString(99959) & FormatSqlText(sortby) & ""
            End If

            handlefields = New ArrayList
            handlevalues = New ArrayList
            headcounter = 0
            Do
                handlefields.Add("")
                handlevalues.Add("")
                headcounter = headcounter + 1
            Loop Until headcounter > 5
            If InStr(searchfield, StringTable.GetString(24834)) Then
                fieldlist = Split(searchfield, StringTable.GetString(24834))
                tshead = fieldlist(0)
                For headcounter = 0 To UBound(fieldlist)
                    If headcounter < 6 Then
                        handlefields(headcounter) = fieldlist(headcounter)
                        handlevalues(headcounter) = fieldlist(headcounter)
                    End If
                    If Not isdbfieldname(fieldlist(headcounter)) Then
                        formerror = StringTable.GetString(202187)
                        Return Nothing
                    End If
                Next
            Else
                handlefields(0) = searchfield
                handlevalues(0) = searchfield
                tshead = searchfield
            End If

            editpage = ""
            If uname = StringTable.GetString(26597) Then
                editpage = StringTable.GetString(202216)
            End If
            If uname = StringTable.GetString(46966) Then
                editpage = StringTable.GetString(202243)
            End If
            If uname = StringTable.GetString(29733) Then
                editpage = StringTable.GetString(202272)
            End If
            If uname = StringTable.GetString(46928) Then
                editpage = StringTable.GetString(202297)
            End If
            If uname = StringTable.GetString(202332) Then
                editpage = StringTable.GetString(202351)
            End If
            If uname = StringTable.GetString(202386) Then
                editpage = StringTable.GetString(202403)
            End If
            If uname = StringTable.GetString(46945) Then
                editpage = StringTable.GetString(202438)
            End If
            If uname = StringTable.GetString(31475) Then
                editpage = StringTable.GetString(70538)
            End If
            If uname = StringTable.GetString(140776) Then
                editpage = StringTable.GetString(202475)
            End If
            If uname = StringTable.GetString(200558) And searchstring = StringTable.GetString(200573) Then
                editpage = StringTable.GetString(202506)
            End If
            If uname = StringTable.GetString(200558) And searchstring = StringTable.GetString(200608) Then
                editpage = StringTable.GetString(202506)
            End If

            If editpage = "" Then
                formerror = StringTable.GetString(202549)
                Return Nothing
            ElseIf Not isdbfieldname(tshead) Then
                formerror = StringTable.GetString(202187)
                Return Nothing
            ElseIf searchfield2 <> "" And Not isdbfieldname(searchfield2) Then
                formerror = StringTable.GetString(202576)
                Return Nothing
            ElseIf searchfield3 <> "" And Not isdbfieldname(searchfield3) Then
                formerror = StringTable.GetString(202609)
                Return Nothing
            End If

            headcounter = 0
            Do
                If handlefields(headcounter) <> "" Then
                    If Not isdbfieldname(handlefields(headcounter)) Then
                        formerror = StringTable.GetString(202187)
                        Return Nothing
                    End If
                End If
                headcounter = headcounter + 1
            Loop Until headcounter > 5

            headcounter = 0
            Do
                If handlevalues(headcounter) = StringTable.GetString(200802) Then
                    handlevalues(headcounter) = StringTable.GetString(202642)
                End If
                If handlevalues(headcounter) = StringTable.GetString(31168) Then
                    handlevalues(headcounter) = StringTable.GetString(202649)
                End If
                If handlevalues(headcounter) = StringTable.GetString(85397) Then
                    handlevalues(headcounter) = StringTable.GetString(202664)
                End If
                If handlevalues(headcounter) = StringTable.GetString(111268) Then
                    handlevalues(headcounter) = StringTable.GetString(202689)
                End If
                If handlevalues(headcounter) = StringTable.GetString(85433) Then
                    handlevalues(headcounter) = StringTable.GetString(183683)
                End If
                If handlevalues(headcounter) = StringTable.GetString(31302) Then
                    handlevalues(headcounter) = StringTable.GetString(183742)
                End If
                If handlevalues(headcounter) = StringTable.GetString(31287) Then
                    handlevalues(headcounter) = StringTable.GetString(202712)
                End If
                If handlevalues(headcounter) = StringTable.GetString(31321) Then
                    handlevalues(headcounter) = StringTable.GetString(202731)
                End If
                If handlevalues(headcounter) = StringTable.GetString(143329) Then
                    handlevalues(headcounter) = StringTable.GetString(202748)
                End If
                If handlevalues(headcounter) = StringTable.GetString(114320) Then
                    handlevalues(headcounter) = StringTable.GetString(202769)
                End If
                If handlevalues(headcounter) = StringTable.GetString(22154) Then
                    handlevalues(headcounter) = StringTable.GetString(183683)
                End If
                If handlevalues(headcounter) = StringTable.GetString(114446) Then
                    handlevalues(headcounter) = StringTable.GetString(202786)
                End If
                headcounter = headcounter + 1
            Loop Until headcounter > 5

            If searchtype = StringTable.GetString(202795) And (operator1 <> StringTable.GetString(22151) And operator1 <> StringTable.GetString(22148) And operator1 <> StringTable.GetString(20468)) Then
                formerror = StringTable.GetString(202812)
                Return Nothing
            ElseIf searchfield2 <> "" And searchtype2 = StringTable.GetString(202795) And (operator2 <> StringTable.GetString(22151) And operator2 <> StringTable.GetString(22148) And operator2 <> StringTable.GetString(20468)) Then
                formerror = StringTable.GetString(202847)
                Return Nothing
            ElseIf searchfield3 <> "" And searchtype3 = StringTable.GetString(202795) And (operator3 <> StringTable.GetString(22151) And operator3 <> StringTable.GetString(22148) And operator3 <> StringTable.GetString(20468)) Then
                formerror = StringTable.GetString(202886)
                Return Nothing
            End If

            querystring = StringTable.GetString(202925) & uname
            querystring = querystring & StringTable.GetString(202940) & searchfield & StringTable.GetString(202955) & System.Web.HttpContext.Current.Server.UrlEncode(searchstring) & StringTable.GetString(202968) & System.Web.HttpContext.Current.Server.UrlEncode(searchtype) & StringTable.GetString(202989) & System.Web.HttpContext.Current.Server.UrlEncode(operator1)
            querystring = querystring & StringTable.GetString(203006) & System.Web.HttpContext.Current.Server.UrlEncode(searchmode)
            querystring = querystring & StringTable.GetString(203029) & searchfield2 & StringTable.GetString(203046) & System.Web.HttpContext.Current.Server.UrlEncode(searchstring2) & StringTable.GetString(203061) & System.Web.HttpContext.Current.Server.UrlEncode(searchtype2) & StringTable.GetString(203084) & System.Web.HttpContext.Current.Server.UrlEncode(operator2)
            querystring = querystring & StringTable.GetString(203103) & searchfield3 & StringTable.GetString(203120) & System.Web.HttpContext.Current.Server.UrlEncode(searchstring3) & StringTable.GetString(203135) & System.Web.HttpContext.Current.Server.UrlEncode(searchtype3) & StringTable.GetString(203158) & System.Web.HttpContext.Current.Server.UrlEncode(operator3)
            querystring = querystring & StringTable.GetString(203177) & System.Web.HttpContext.Current.Server.UrlEncode(perpagetext)

            shead0 = StringTable.GetString(203196) & querystring & StringTable.GetString(131706) & handlefields(0) & StringTable.GetString(6448) & pcase(handlevalues(0)) & StringTable.GetString(63308)
            shead1 = StringTable.GetString(203196) & querystring & StringTable.GetString(131706) & handlefields(1) & StringTable.GetString(6448) & pcase(handlevalues(1)) & StringTable.GetString(63308)
            shead2 = StringTable.GetString(203196) & querystring & StringTable.GetString(131706) & handlefields(2) & StringTable.GetString(6448) & pcase(handlevalues(2)) & StringTable.GetString(63308)
            shead3 = StringTable.GetString(203196) & querystring & StringTable.GetString(131706) & handlefields(3) & StringTable.GetString(6448) & pcase(handlevalues(3)) & StringTable.GetString(63308)
            shead4 = StringTable.GetString(203196) & querystring & StringTable.GetString(131706) & handlefields(4) & StringTable.GetString(6448) & pcase(handlevalues(4)) & StringTable.GetString(63308)
            shead5 = StringTable.GetString(203196) & querystring & StringTable.GetString(131706) & handlefields(5) & StringTable.GetString(6448) & pcase(handlevalues(5)) & StringTable.GetString(63308)
            displayfields = Replace(searchfield, StringTable.GetString(24834), StringTable.GetString(24330))

            If searchtype = StringTable.GetString(203229) And searchstring = "" And tshead = StringTable.GetString(114320) Then
                where1 = StringTable.GetString(203236)
            ElseIf searchtype = StringTable.GetString(129782) And searchstring = "" And tshead = StringTable.GetString(114446) Then
                where1 = StringTable.GetString(203236)
            ElseIf searchtype = StringTable.GetString(203229) Then
                If Not IsNumeric(searchstring) Then
                    formerror = StringTable.GetString(203245)
                    Return Nothing
                End If
                where1 = tshead & StringTable.GetString(20468) & FormatSqlText(searchstring)
            ElseIf searchtype = StringTable.GetString(203306) Then
                If Not IsNumeric(searchstring) Then
                    formerror = StringTable.GetString(203245)
                    Return Nothing
                End If
                where1 = tshead & StringTable.GetString(22148) & FormatSqlText(searchstring)
            ElseIf searchtype = StringTable.GetString(203315) Then
                If Not IsNumeric(searchstring) Then
                    formerror = StringTable.GetString(203245)
                    Return Nothing
                End If
                where1 = tshead & StringTable.GetString(22151) & FormatSqlText(searchstring)
            ElseIf searchtype = StringTable.GetString(202795) Then
                If Not IsNumeric(searchstring) Then
                    formerror = StringTable.GetString(203245)
                    Return Nothing
                End If
                where1 = tshead & operator1 & FormatSqlText(searchstring)
            ElseIf searchtype = StringTable.GetString(129782) Then
                If Not IsDate(savedate(searchstring)) Then
                    formerror = StringTable.GetString(203324)
                    Return Nothing
                End If
                where1 = tshead & StringTable.GetString(20468) & fixsqldate(savedate(searchstring))
            Else
                If searchmode = StringTable.GetString(203381) Then
                    joinword = StringTable.GetString(21107)
                ElseIf searchmode = StringTable.GetString(203388) Then
                    joinword = StringTable.GetString(203393)
                Else
                    joinword = ""
                End If
                If searchmode = "" Then
                    multiwhere = tshead & StringTable.GetString(203402) & FormatSqlText(searchstring) & StringTable.GetString(132061)
                Else
                    searchstring = Replace(searchstring, StringTable.GetString(20465), StringTable.GetString(24834))
                    wordset = Split(searchstring, StringTable.GetString(24834))
                    multiwhere = StringTable.GetString(24846)
                    For wordcounter = 0 To UBound(wordset)
                        If wordcounter = 0 Then
                            multiwhere = multiwhere & tshead & StringTable.GetString(203402) & FormatSqlText(Trim(wordset(wordcounter))) & StringTable.GetString(132061)
                        Else
                            multiwhere = multiwhere & joinword & tshead & StringTable.GetString(203402) & FormatSqlText(Trim(wordset(wordcounter))) & StringTable.GetString(132061)
                        End If
                    Next
                    multiwhere &= StringTable.GetString(24408)
                End If
                where1 = multiwhere
                If MasterFunctions.dbtype = StringTable.GetString(21771) Then
                    where1 = Replace(multiwhere, StringTable.GetString(203402), StringTable.GetString(203419))
                End If
            End If
            If uname = StringTable.GetString(46966) And tshead <> StringTable.GetString(108593) And tshead <> StringTable.GetString(114320) Then
                where1 &= StringTable.GetString(198437)
            End If

            If searchfield2 <> "" Then
                If searchtype2 = StringTable.GetString(203229) Then
                    If Not IsNumeric(searchstring2) Then
                        formerror = StringTable.GetString(203245)
                        Return Nothing
                    End If
                    where2 = searchfield2 & StringTable.GetString(20468) & FormatSqlText(searchstring2)
                ElseIf searchtype2 = StringTable.GetString(203306) Then
                    If Not IsNumeric(searchstring2) Then
                        formerror = StringTable.GetString(203245)
                        Return Nothing
                    End If
                    where2 = searchfield2 & StringTable.GetString(22148) & FormatSqlText(searchstring2)
                ElseIf searchtype2 = StringTable.GetString(203315) Then
                    If Not IsNumeric(searchstring2) Then
                        formerror = StringTable.GetString(203245)
                        Return Nothing
                    End If
                    where2 = searchfield2 & StringTable.GetString(22151) & FormatSqlText(searchstring2)
                ElseIf searchtype2 = StringTable.GetString(202795) Then
                    If Not IsNumeric(searchstring2) Then
                        formerror = StringTable.GetString(203245)
                        Return Nothing
                    End If
                    where2 = searchfield2 & operator2 & FormatSqlText(searchstring2)
                ElseIf searchtype2 = StringTable.GetString(129782) Then
                    If Not IsDate(savedate(searchstring2)) Then
                        formerror = StringTable.GetString(203324)
                        Return Nothing
                    End If
                    where2 = searchfield2 & StringTable.GetString(20468) & fixsqldate(savedate(searchstring2))
                ElseIf MasterFunctions.dbtype = StringTable.GetString(21771) Then
                    where2 = searchfield2 & StringTable.GetString(203419) & FormatSqlText(searchstring2) & StringTable.GetString(132061)
                Else
                    where2 = searchfield2 & StringTable.GetString(203402) & FormatSqlText(searchstring2) & StringTable.GetString(132061)
                End If
                where2 = StringTable.GetString(203438) & where2 & StringTable.GetString(24408)
            End If

            If searchfield3 <> "" Then
                If searchtype3 = StringTable.GetString(203229) Then
                    If Not IsNumeric(searchstring3) Then
                        formerror = StringTable.GetString(203245)
                        Return Nothing
                    End If
                    where3 = searchfield3 & StringTable.GetString(20468) & FormatSqlText(searchstring3)
                ElseIf searchtype3 = StringTable.GetString(203306) Then
                    If Not IsNumeric(searchstring3) Then
                        formerror = StringTable.GetString(203245)
                        Return Nothing
                    End If
                    where3 = searchfield3 & StringTable.GetString(22148) & FormatSqlText(searchstring3)
                ElseIf searchtype3 = StringTable.GetString(203315) Then
                    If Not IsNumeric(searchstring3) Then
                        formerror = StringTable.GetString(203245)
                        Return Nothing
                    End If
                    where3 = searchfield3 & StringTable.GetString(22151) & FormatSqlText(searchstring3)
                ElseIf searchtype3 = StringTable.GetString(202795) Then
                    If Not IsNumeric(searchstring3) Then
                        formerror = StringTable.GetString(203245)
                        Return Nothing
                    End If
                    where3 = searchfield3 & operator3 & FormatSqlText(searchstring3)
                ElseIf searchtype3 = StringTable.GetString(129782) Then
                    If Not IsDate(savedate(searchstring3)) Then
                        formerror = StringTable.GetString(203324)
                        Return Nothing
                    End If
                    where3 = searchfield3 & StringTable.GetString(20468) & fixsqldate(savedate(searchstring3))
                ElseIf MasterFunctions.dbtype = StringTable.GetString(21771) Then
                    where3 = searchfield3 & StringTable.GetString(203419) & FormatSqlText(searchstring3) & StringTable.GetString(132061)
                Else
                    where3 = searchfield3 & StringTable.GetString(203402) & FormatSqlText(searchstring3) & StringTable.GetString(132061)
                End If
                where3 = StringTable.GetString(203438) & where3 & StringTable.GetString(24408)
            End If

            If sortby = "" Then
                sortby = StringTable.GetString(203451)
            Else
                sortby &= StringTable.GetString(203476)
            End If
            tsearch = StringTable.GetString(47542) & displayfields & StringTable.GetString(21665) & uname & StringTable.GetString(203485) & where1 & where2 & where3 & sortby
            tcount = StringTable.GetString(203500) & uname & StringTable.GetString(203485) & where1 & where2 & where3
            If uname = StringTable.GetString(200558) Then
                tsearch = customsql
                tcount = customcountsql
            End If

            tpage = getrequest(StringTable.GetString(128149))
            If Not IsNumeric(tpage) Then
                tpage = StringTable.GetString(29362)
            End If
            If tpage = "" Then
                currentpage = 1
            Else
                currentpage = Convert.ToInt32(Int(Val(tpage)))
            End If
            If currentpage < 1 Then
                currentpage = 1
            End If
            totalcount = getScalar(tcount)
            recordcount = totalcount
            If MasterFunctions.dbtype = StringTable.GetString(21842) Then
                tsearch = tsearch & StringTable.GetString(100830) & (currentpage * perpage) & ""
            Else
                toptext = StringTable.GetString(8825) & (currentpage * perpage) & StringTable.GetString(20465)
                tsearch = Replace(tsearch, StringTable.GetString(21650), toptext)
            End If

            objDS = New DataSet
            startrow = (currentpage - 1) * perpage
            FillDataSetPaged(objDS, tsearch, StringTable.GetString(128158), startrow, perpage)
            headcounter = 0
            Do
                col1 = New DataColumn(StringTable.GetString(25848) & headcounter, System.Type.GetType(StringTable.GetString(21615)))
                objDS.Tables(0).Columns.Add(col1)
                headcounter = headcounter + 1
            Loop Until headcounter > 5
            If totalcount = 0 Then
                formerror = StringTable.GetString(203543)
                Return Nothing
            End If

            numberofpages = totalcount / perpage
            If numberofpages > Int(totalcount / perpage) Then
                numberofpages = Int(totalcount / perpage) + 1
            End If
            lastrow = perpage - 1
            firstrecord = 0
            If lastrow >= totalcount Then
                lastrow = totalcount - 1
            End If
            For currentdataset = 0 To objDS.Tables(0).Rows.Count - 1
                headcounter = 0
                Do
                    If handlefields(headcounter) <> "" Then
                        linkstart = StringTable.GetString(63479) & editpage & StringTable.GetString(203572) & objDS.Tables(0).Rows(currentdataset)(StringTable.GetString(8928)) & StringTable.GetString(6448)
                        linkend = StringTable.GetString(63308)
                        If InStr(handlefields(headcounter), StringTable.GetString(31276)) > 0 And InStr(handlefields(headcounter), StringTable.GetString(203581)) = 0 Then
                            objDS.Tables(0).Rows(currentdataset)(StringTable.GetString(25848) & headcounter) = linkstart & showcurr(checkNullN(objDS.Tables(0).Rows(currentdataset)(handlefields(headcounter)))) & linkend
                        ElseIf InStr(handlefields(headcounter), StringTable.GetString(129782)) Then
                            objDS.Tables(0).Rows(currentdataset)(StringTable.GetString(25848) & headcounter) = linkstart & showdate(objDS.Tables(0).Rows(currentdataset)(handlefields(headcounter))) & linkend
                        ElseIf InStr(handlefields(headcounter), StringTable.GetString(29781)) Then
                            objDS.Tables(0).Rows(currentdataset)(StringTable.GetString(25848) & headcounter) = linkstart & dohtmlencode(Left(checkNull(objDS.Tables(0).Rows(currentdataset)(handlefields(headcounter))), 50)) & StringTable.GetString(203602) & linkend
                        Else
                            objDS.Tables(0).Rows(currentdataset)(StringTable.GetString(25848) & headcounter) = linkstart & dohtmlencode(checkNull(objDS.Tables(0).Rows(currentdataset)(handlefields(headcounter)))) & linkend
                        End If
                        If demomode = StringTable.GetString(491) And adminlevel > -1 Then
                            If uname = StringTable.GetString(46966) Or uname = StringTable.GetString(46928) Or uname = StringTable.GetString(202386) Or uname = StringTable.GetString(46945) Then
                                If InStr(handlefields(headcounter), StringTable.GetString(22694)) Then
                                    objDS.Tables(0).Rows(currentdataset)(StringTable.GetString(25848) & headcounter) = linkstart & StringTable.GetString(22171) & linkend
                                End If
                                If InStr(handlefields(headcounter), StringTable.GetString(22634)) Then
                                    objDS.Tables(0).Rows(currentdataset)(StringTable.GetString(25848) & headcounter) = linkstart & StringTable.GetString(22641) & linkend
                                End If
                                If InStr(handlefields(headcounter), StringTable.GetString(22190)) Then
                                    objDS.Tables(0).Rows(currentdataset)(StringTable.GetString(25848) & headcounter) = linkstart & StringTable.GetString(22201) & linkend
                                End If
                                If InStr(handlefields(headcounter), StringTable.GetString(22468)) Then
                                    objDS.Tables(0).Rows(currentdataset)(StringTable.GetString(25848) & headcounter) = linkstart & StringTable.GetString(22483) & linkend
                                End If
                                If InStr(handlefields(headcounter), StringTable.GetString(22410)) Then
                                    objDS.Tables(0).Rows(currentdataset)(StringTable.GetString(25848) & headcounter) = linkstart & StringTable.GetString(203609) & linkend
                                End If
                                If handlefields(headcounter) = StringTable.GetString(23106) Then
                                    objDS.Tables(0).Rows(currentdataset)(StringTable.GetString(25848) & headcounter) = linkstart & StringTable.GetString(203642) & linkend
                                End If
                                If handlefields(headcounter) = StringTable.GetString(22335) Then
                                    objDS.Tables(0).Rows(currentdataset)(StringTable.GetString(25848) & headcounter) = linkstart & StringTable.GetString(203642) & linkend
                                End If
                                If handlefields(headcounter) = StringTable.GetString(22305) Then
                                    objDS.Tables(0).Rows(currentdataset)(StringTable.GetString(25848) & headcounter) = linkstart & StringTable.GetString(203642) & linkend
                                End If
                            End If
                        End If
                    End If
                    headcounter = headcounter + 1
                Loop Until headcounter > 5
            Next

            dv = objDS.Tables(StringTable.GetString(128158)).DefaultView
            paginglinktext = ""
            firstpage = 1
            If currentpage <> 1 Then
                paginglinktext = StringTable.GetString(203679) & (currentpage - 1) & querystring & StringTable.GetString(131706) & dourlencode(sortorder) & StringTable.GetString(203712)
            End If
            If numberofpages > 1 Then
                startpage = 1
                endpage = 10
                If numberofpages <= 10 Or currentpage < 10 Then
                    startpage = 1
                    endpage = 10
                Else
                    startpage = currentpage - 8
                    endpage = currentpage + 1
                End If
                If startpage < 1 Then
                    startpage = 1
                End If
                If endpage > numberofpages Then
                    endpage = CInt(numberofpages)
                End If
                lastpage = CInt(numberofpages)
                If lastpage - currentpage > 24 Then
                    lastpage = currentpage + 24
                End If
                If startpage <> 1 Then
                    paginglinktext = paginglinktext & StringTable.GetString(203753) & querystring & StringTable.GetString(131706) & dourlencode(sortorder) & StringTable.GetString(203790)
                    If startpage <> 2 Then
                        paginglinktext &= StringTable.GetString(203807)
                    End If
                End If
                For pagecounter = startpage To endpage
                    If pagecounter = currentpage Then
                        paginglinktext = paginglinktext & StringTable.GetString(20465) & pagecounter & StringTable.GetString(20465)
                    Else
                        paginglinktext = paginglinktext & StringTable.GetString(203679) & pagecounter & querystring & StringTable.GetString(131706) & dourlencode(sortorder) & StringTable.GetString(6448) & pagecounter & StringTable.GetString(85766)
                    End If
                Next
                If endpage <> numberofpages And numberofpages > 10 Then
                    If numberofpages - endpage <> 1 Then
                        paginglinktext &= StringTable.GetString(203807)
                    End If
                    paginglinktext = paginglinktext & StringTable.GetString(203679) & numberofpages & querystring & StringTable.GetString(131706) & dourlencode(sortorder) & StringTable.GetString(6448) & numberofpages & StringTable.GetString(85766)
                End If
            End If
            If currentpage < numberofpages Then
                paginglinktext = paginglinktext & StringTable.GetString(203818) & (currentpage + 1) & querystring & StringTable.GetString(131706) & dourlencode(sortorder) & StringTable.GetString(203863)
            End If
            paginglinks = paginglinktext
            Return dv
        End Function
    End Class
End Namespace
