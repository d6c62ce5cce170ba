' Builds pieces of the store's pages and prepares the admin pages for a request. Each admin page
' starts with one of the two load routines, which read configuration, apply the HTTPS check and
' then confirm the admin login. The default admin page also probes the database and records the
' outcome in defaultdbtest. getpdshopvpath works out the shop's base folder and the product filter
' from the request path, caching the folder in pdshopvpath. LoadTemplateFile and getCssClass
' supply template CSS text, served from the ASP.NET cache where possible.
Option Strict Off
Imports Microsoft.VisualBasic
Imports System.Web.HttpContext
Imports System.Web
Imports System.IO.StringWriter
Imports System.IO.File
Imports System.Data.SqlClient
Imports System.IO
Imports System.Security.Cryptography.CryptoStream
Imports System.Security.Cryptography
Imports System.Web.HttpServerUtility
Imports System.Web.UI


Namespace VelriTro
Partial Public Class AlbeToFunctions
Inherits system.web.ui.page


''' <summary>
''' Returns the sort and show dropdowns for listing pages, keeping the current pagesortby and
''' pageviewby choices selected.
''' </summary>
Function getSortbyHtml() As string

	Dim tout as string
	Dim s1cl as String = ""
	Dim s2cl as String = ""
	Dim s3cl as String = ""
	Dim s4cl as String = ""
	Dim s5cl as String = ""
	Dim s6cl as String = ""
	Dim s7cl as String = ""

	' Mobile pages get no sort controls at all.
	If thisismobilepage=1
		return ""
	End If


	tout = getsystext("Sort by") & ": "
	tout &= "<select class=""select"" name=""pagesortby"">"
	' The blank first option shows when pagesortby matches none of the five codes.
	tout &= "<option value="""">&nbsp;</option>"
	
	if pagesortby = "AZ" then s1cl = "selected"
	if pagesortby = "ZA" then s2cl = "selected"
	if pagesortby = "LH" then s3cl = "selected"
	if pagesortby = "HL" then s4cl = "selected"
	if pagesortby = "New" then s5cl = "selected"

	tout &= "<option value=""AZ"" " & s1cl & ">" & getsystext("Product Name A-Z") & "</option>"
	tout &= "<option value=""ZA"" " & s2cl & ">" & getsystext("Product Name Z-A") & "</option>"
	tout &= "<option value=""LH"" " & s3cl & ">" & getsystext("Price Low-High") & "</option>"
	tout &= "<option value=""HL"" " & s4cl & ">" & getsystext("Price High-Low") & "</option>"
	tout &= "<option value=""New"" " & s5cl & ">" & getsystext("New") & "</option>"

	tout &= "</select>"


	tout = tout & ": " & getsystext("Show") & ": "
	tout &= "<select class=""select"" name=""pageviewby"">"
	
	
	' There is no blank option here, so an unknown pageviewby shows "All", the first option.
	if pageviewby = "Sale" then s6cl = "selected"
	if pageviewby = "All" then s7cl = "selected"
	
	tout &= "<option value=""All"" " & s7cl & ">" & getsystext("All") & "</option>"
	tout &= "<option value=""Sale"" " & s6cl & ">" & getsystext("On Sale") & "</option>"

	
	tout &= "</select>"

	Return tout


End Function


''' <summary>
''' The order matters: configuration and the HTTPS check come before the login check, which uses the
''' page's security level.
''' </summary>
Sub LoadPDadminSetup(pageseclevel As Integer)
		MasterFunctions=new WELMENIX.PDMasterFunctions
    	getConfigSettings

		doEnforceAdminssl

    	If getWebConfigSetting("demomode")="YES" Then demomode="YES"
    	adminerrors=1
	  	XmlDebugSetting = getWebConfigSetting("pdxmldebug") & ""
	  	pdrecrypttool = getWebConfigSetting("pdrecrypttool") & ""

		MasterFunctions.LoadPDadminMaster()
    	verifyadminloggedin(pageseclevel)

End Sub


Sub LoadPDadminDefault(fpagelevel As Integer)

		MasterFunctions=new WELMENIX.PDMasterFunctions
        getConfigSettings

		doEnforceAdminssl

        If getWebConfigSetting("demomode")="YES" Then demomode="YES"
    	adminerrors=1
	  	XmlDebugSetting = getWebConfigSetting("pdxmldebug") & ""
	  	pdrecrypttool = getWebConfigSetting("pdrecrypttool") & ""
		
		
		MasterFunctions.LoadPDadminMaster()
		
	

		' dbtest ends as 1 only if every probe below succeeds, and any failure drops it to 0.
		Dim dbtest As Integer
		Try
			' Tests that the database can be reached and read; on failure the login check runs
			' with level 0 instead of the page's level.
			sqlexecutenotry( "SELECT dbname from dbversion" )
			dbtest = 1
		Catch ex As Exception
			System.Web.HttpContext.Current.Server.ClearError()
			dbtest = 0
			verifyadminloggedin(0)
		End Try

		If dbtest = 1 Then
			Try
				' Sets a column to its own value, which tests write access without changing any
				' data.
				sqlexecutenotry( "update admins set resets=resets where aid=0" )
			Catch ex As Exception
				dbtest = 0
				System.Web.HttpContext.Current.Server.ClearError()
				verifyadminloggedin(0)
			End Try
		End If

		If dbtest = 1 Then
			' The admin session is reloaded with the real page level once the database is known to
			' work.
			UnloadPDadmin()
			LoadPDadmin(fpagelevel)
			Try
				' Tests that the Email_PDcheckout column exists; a failure here only marks dbtest
				' 0 and does not repeat the login check.
				sqlexecutenotry( "select Email_PDcheckout from dbversion" )
			Catch ex As Exception
				dbtest = 0
				System.Web.HttpContext.Current.Server.ClearError()
			End Try
		End If


		defaultdbtest = dbtest

End Sub


''' <summary>
''' Acts only when enforceadminhttps is "YES" and the request is not secure.
''' </summary>
Sub doEnforceAdminssl()


	If getWebConfigSetting("enforceadminhttps")="YES" Then
	If System.Web.HttpContext.Current.Request.IsSecureConnection.Equals(false) Then
		Dim thostname As String = System.Web.HttpContext.Current.Request.ServerVariables("SERVER_NAME")
		Dim stempURL As String = System.Web.HttpContext.Current.Request.ServerVariables("URL")
		' Without an "ssl" request value, the three login, helpdesk and download pages show the
		' https address of the current URL. Every other page gets the general SSL error.
		If getrequest("ssl")="" And (instr(stempURL,"adminlogin.aspx")>0 or instr(stempURL,"helpdesk.aspx")>0 or instr(stempURL,"admindownload.aspx")>0) Then

				Dim tempURL As String = "https://" + thostname + stempURL
				Dim thtml As String = "<p align=""left""><b><font face=""Arial, Helvetica, sans-serif"" size=""2"">"
				thtml += "<br><a href=""javascript: history.go(-2)"">Click here to go back.</a><br>"
				thtml += "</font></b></p>"
				thtml += "<p align=""justify""><font face=""Verdana"" size=""1"">"
				thtml = thtml & "</font><br><br><span style=""font-family: Verdana; color: #FFFFFF; font-size: 10pt; font-weight: bold; background-color: #C0C0C0"">" & System.Web.HttpUtility.HtmlEncode(tempurl) & "</span><br>"
				thtml += "<br>loginssl=""NO""</font><font face=""Arial, Helvetica, sans-serif"" size=""2"">"
    			thtml += "</font></p>"	
				Me.showErrorMessage("You must use SSL in order to view this page for this page to work:<br><br>" & thtml)
		Else
				Me.showError(0,"This action requires SSL security.","Please enable SSL on your site for this section of your store to work.","<script language=""JavaScript"" src=""siteforward4.js""></script>","")
		End If
	End If
	End if

End Sub

''' <summary>
''' Later calls return the folder saved in pdshopvpath without looking at the request again.
''' </summary>
Function getpdshopvpath as string

	Dim npath as String
	Dim npathlow as string
	Dim npathrev as String
	Dim vpathb as String
	dim pathspace as Array


	if len(pdshopvpath)>0
		getpdshopvpath = pdshopvpath
		exit function
	end if

	npath = System.Web.HttpContext.Current.Request.Path

	npathlow = Lcase(npath)
	If instr(npathlow,".aspx")<>0 Then 'user using .aspx extensions for store pages
		Dim tpath as String = npath

		Dim tempspot as Integer = instr(npathlow,".aspx")
		' This keeps the text up to and including the ".": "/shop/default.aspx/cat/12" becomes
		' "/shop/default.".
		npath = left(npath,tempspot)

		' For "/shop/default.aspx/cat/12" the "." is at 14, so the last 25-14-5=6 characters give
		' "cat/12"; without a path after ".aspx" it is empty.
		Dim fvpath as String = right(tpath,Math.Max(0,len(tpath)-tempspot-5))


		if right(fvpath,1)="/" Then
			fvpath = left(fvpath,len(fvpath)-1)
		End if

		If urlrewriteon="Y" Then
			' With URL rewriting on, the lowercased trailing path is looked up in vstoreurls under
			' the 'Default' key.
			shoprewriteSql = "SELECT norm_Name, nDisplay FROM vstoreurls WHERE norm_name='" & formatsqltext(lcase(fvpath)) & "' and pkey='Default'"
		Else
			' Only a numeric last segment becomes a product filter: "cat/12" gives
			' "albeto.prodid=12"; anything else clears the filter.
			pathspace=split(fvpath,"/")
			vpathb = pathspace(ubound(pathspace)) & ""
			If checkint(vpathb) then
				shoprewriteSql = "albeto.prodid=" & checksqlN(vpathb)
			Else
				shoprewriteSql = ""
			End If
		End If
		

	End if

	' Cuts everything after the last "/", so "/shop/default." gives "/shop/". A path with no "/"
	' is kept whole.
	npathrev = StrReverse(npath)
	Dim posslash As Integer = instr(npathrev,"/")
	npathrev = StrReverse(Right(npathrev,Len(npathrev)-(posslash -1)))
	
	pdshopvpath=npathrev
	getpdshopvpath = npathrev

End function


 Private Function LoadTemplateFile(cssname As String) As String
    Dim templateCacheKey As String
    Dim contents As String
    Dim cacheFilePath As String

    ' The configured value is a prefix used both as the cache key and as the template's virtual
    ' path.
    templateCacheKey = getWebConfigSetting("templateCacheKey")

    contents = CStr(System.Web.HttpContext.Current.Cache(templateCacheKey & cssname))

    If contents = "" Or IsDBNull(contents) Or contents Is Nothing Then
     
	 cacheFilePath = System.Web.HttpContext.Current.Server.MapPath(templateCacheKey & cssname)
      If System.IO.File.Exists(cacheFilePath) Then
        Dim reader As New StreamReader(cacheFilePath)
        contents = reader.ReadToEnd()
        reader.Close()
      Else
        ' When LoadTemplateCss is 1, a missing file gives empty CSS rather than a message.
        If LoadTemplateCss = 1 Then
          Return ""
        End If
        Return "The template CSS file for """ & cssname & """ Not found."
      End If
      ' The cache entry depends on the file, so editing the file evicts it and the next call reads
      ' it again.
      System.Web.HttpContext.Current.Cache.Insert(templateCacheKey & cssname, contents, New System.Web.Caching.CacheDependency(System.Web.HttpContext.Current.Server.MapPath(templateCacheKey & cssname)))
      Return contents
    Else
      Return contents
    End If
  End Function


	''' <summary>
	''' Adds a leading "#" only when none is present: "ff0000" becomes "#ff0000", and an empty
	''' string stays empty.
	''' </summary>
	Function fixcolor(strin As String) As String
	If strin="" then
		Return ""
	End if
	If instr(strin,"#")=0 then
		strin = "#" & strin
	End If
	Return strin
	End Function


''' <summary>
''' Returns the text between the braces after the first occurrence of strin. For example, ".title"
''' in ".title {color:red}" gives "color:red".
''' </summary>
Function getCssClass(strin As String, stemp As String) As string

    Dim i1 As Integer
    Dim i2 As Integer
    Dim tout As String
    i1 = stemp.IndexOf(strin)
    If i1 < 0 Then
      ' "###NA###" lets callers tell a missing selector apart from an empty rule.
      Return "###NA###"
    End If
    i1 = stemp.IndexOf("{", i1) + 1
    i2 = stemp.IndexOf("}", i1)
    ' With no closing brace, the result is empty.
    If i2 > 0 Then
      tout = stemp.Substring(i1, i2 - i1)
    Else
      tout = ""
    End If
    Return tout
End Function

End Class 
End Namespace
