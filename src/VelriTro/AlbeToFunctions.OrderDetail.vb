' Builds a DataView of order or cart lines for display. It loads a parent table of lines and a
' child table of options from the database, then fills many added columns with encoded text,
' formatted prices, buttons and image markup. A numeric order id selects queries keyed on the
' order; any other value selects queries keyed on cartid. In order mode it first runs a statement
' for each option id from one query that has no match in another. While walking lines it appends
' per-line values to class-level lists, and in cart mode it can flag rows from inverrordetail, so
' callers read those shared fields after this returns.
Imports Microsoft.VisualBasic
Imports System
Imports System.Xml
Imports system.text
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports System.Web
Imports System.Collections
Imports System.Web.UI
Imports App.Resources

Namespace VelriTro
Partial Public Class AlbeToFunctions : Inherits System.Web.UI.Page

	''' <summary>
	''' Returns a view over the line table that carries a relation to the option table, so a bound
	''' control can reach each line's options. cartid is also used in button links whatever the
	''' mode.
	''' </summary>
	Public Function bindorderdetail(ByVal cartid As String, ByVal orderid As String) As DataView
		Dim sSQL, orSQL As String
		Dim DV As DataView
		Dim sqlstatus As String
		Dim cnt1, cntx, itemcnt, cnt2, cnt3, cnt6 As Integer
		Dim opcnt As String
		Dim smsg, vpn, itemurl, sqlprefix, invitem As String
		Dim screenprice As Double
		Dim ds As DataSet
		Dim dc As DataColumn
		Dim idrel As DataRelation
		Dim opsql As String

		' IsNumeric decides the mode. "123" picks status 117020 and order-keyed queries, while an
		' empty or non-numeric value such as "abc" picks 108659 and cart-keyed queries.
		If IsNumeric(orderid) Then
			sqlstatus = StringTable.GetString(117020)
		Else
			sqlstatus = StringTable.GetString(108659)
		End If
		If sqlstatus = StringTable.GetString(117020) Or sqlstatus = StringTable.GetString(117037) Then
			' The order id goes through checksqlN and the cart id through FormatSqlText before
			' being spliced between fixed fragments. sSQL and orSQL share the same tail and are
			' later reused under different prefixes, so their filters always agree.
			sSQL = StringTable.GetString(117048) & checksqlN(orderid) & StringTable.GetString(117139)
			orSQL = StringTable.GetString(117196) & checksqlN(orderid) & StringTable.GetString(117139)
		Else
			sSQL = StringTable.GetString(117249) & FormatSqlText(cartid) & StringTable.GetString(117340)
			orSQL = StringTable.GetString(117399) & FormatSqlText(cartid) & StringTable.GetString(117340)
		End If
		' Order mode only: DS2 holds ids from orSQL and DS3 holds ids from sSQL. For each DS2 id
		' absent from DS3, the code sets formerror and runs a statement built from that id and the
		' order id.
		If sqlstatus = StringTable.GetString(117020) Then
			opsql = StringTable.GetString(117452) & orSQL
			Dim DS2, DS3 As DataSet
			Dim cnt4, cnt5 As Integer
			DS2 = New DataSet
			FillDataSet(DS2, opsql, StringTable.GetString(117513))
			cnt4 = DS2.Tables(0).Rows.Count
			If cnt4 > 0 Then
				opsql = StringTable.GetString(117536) & sSQL
				DS3 = New DataSet
				FillDataSet(DS3, opsql, StringTable.GetString(117591))
				cnt5 = DS3.Tables(0).Rows.Count
				' Membership is a nested linear scan, so cost grows as DS2 rows times DS3 rows.
				' intincart is reset for each outer row and is only ever set, never cleared, by a
				' match.
				For cnt1 = 0 To cnt4 - 1
					Dim iopt As Integer = checkNullN(DS2.Tables(0).Rows(cnt1)(StringTable.GetString(30104)))
					Dim intincart As Integer = 0
					If cnt5 > 0 Then
						For cnt2 = 0 To cnt5 - 1
							If iopt = checkNullN(DS3.Tables(0).Rows(cnt2)(StringTable.GetString(8928))) Then
								intincart = 1
							End If
						Next
					End If
					' Ids of zero or below, including nulls that checkNullN turns into 0, are
					' skipped. orderid is a numeric string here, so VB converts it for the
					' comparison with 0.
					If intincart = 0 And iopt > 0 And orderid > 0 Then
						formerror = StringTable.GetString(117612)
						sqlexecute(StringTable.GetString(117760) & iopt & StringTable.GetString(117847) & orderid)
					End If
				Next
			End If
		End If
		' Both queries get the same sqlprefix and are loaded as two named tables. The code below
		' addresses them both by index and by these names at the end, so it assumes the 119048
		' table is Tables(0) and the 119059 table is Tables(1).
		sqlprefix = StringTable.GetString(117874)
		ds = New DataSet
		FillDataSet2(ds, sqlprefix & sSQL, StringTable.GetString(119048), sqlprefix & orSQL, StringTable.GetString(119059))
		' Expression column 119074 is computed by its looked-up expression and is the parent key
		' of the relation built at the end; 119426 in the option table is its child counterpart.
		dc = New DataColumn(StringTable.GetString(119074), Type.GetType(StringTable.GetString(119087)))
		dc.Expression = StringTable.GetString(66969)
		ds.Tables(0).Columns.Add(dc)
		' The remaining added columns start null and are filled row by row below. Any column a
		' branch leaves unset stays null in the view, for example 119300 on lines without options
		' or 119336 on rows with no inventory flag.
		dc = New DataColumn(StringTable.GetString(119112), Type.GetType(StringTable.GetString(21615)))
		ds.Tables(0).Columns.Add(dc)
		dc = New DataColumn(StringTable.GetString(85433), Type.GetType(StringTable.GetString(21615)))
		ds.Tables(0).Columns.Add(dc)
		dc = New DataColumn(StringTable.GetString(107253), Type.GetType(StringTable.GetString(21615)))
		ds.Tables(0).Columns.Add(dc)
		dc = New DataColumn(StringTable.GetString(31168), Type.GetType(StringTable.GetString(21615)))
		ds.Tables(0).Columns.Add(dc)
		dc = New DataColumn(StringTable.GetString(119131), Type.GetType(StringTable.GetString(21615)))
		ds.Tables(0).Columns.Add(dc)
		dc = New DataColumn(StringTable.GetString(107136), Type.GetType(StringTable.GetString(21615)))
		ds.Tables(0).Columns.Add(dc)
		dc = New DataColumn(StringTable.GetString(107157), Type.GetType(StringTable.GetString(21615)))
		ds.Tables(0).Columns.Add(dc)
		dc = New DataColumn(StringTable.GetString(119156), Type.GetType(StringTable.GetString(21615)))
		ds.Tables(0).Columns.Add(dc)
		dc = New DataColumn(StringTable.GetString(119171), Type.GetType(StringTable.GetString(21615)))
		ds.Tables(0).Columns.Add(dc)
		dc = New DataColumn(StringTable.GetString(119198), Type.GetType(StringTable.GetString(21615)))
		ds.Tables(0).Columns.Add(dc)
		dc = New DataColumn(StringTable.GetString(119227), Type.GetType(StringTable.GetString(21615)))
		ds.Tables(0).Columns.Add(dc)
		dc = New DataColumn(StringTable.GetString(119246), Type.GetType(StringTable.GetString(21615)))
		ds.Tables(0).Columns.Add(dc)
		dc = New DataColumn(StringTable.GetString(119267), Type.GetType(StringTable.GetString(21615)))
		ds.Tables(0).Columns.Add(dc)
		dc = New DataColumn(StringTable.GetString(119300), Type.GetType(StringTable.GetString(21615)))
		ds.Tables(0).Columns.Add(dc)
		dc = New DataColumn(StringTable.GetString(119325), Type.GetType(StringTable.GetString(21615)))
		ds.Tables(0).Columns.Add(dc)
		dc = New DataColumn(StringTable.GetString(119336), Type.GetType(StringTable.GetString(21615)))
		ds.Tables(0).Columns.Add(dc)
		dc = New DataColumn(StringTable.GetString(115665), Type.GetType(StringTable.GetString(21615)))
		ds.Tables(0).Columns.Add(dc)
		dc = New DataColumn(StringTable.GetString(119353), Type.GetType(StringTable.GetString(21615)))
		ds.Tables(0).Columns.Add(dc)
		dc = New DataColumn(StringTable.GetString(119378), Type.GetType(StringTable.GetString(21615)))
		ds.Tables(0).Columns.Add(dc)
		dc = New DataColumn(StringTable.GetString(119401), Type.GetType(StringTable.GetString(21615)))
		ds.Tables(0).Columns.Add(dc)
		dc = New DataColumn(StringTable.GetString(119426), Type.GetType(StringTable.GetString(119087)))
		dc.Expression = StringTable.GetString(119439)
		ds.Tables(1).Columns.Add(dc)
		dc = New DataColumn(StringTable.GetString(119452), Type.GetType(StringTable.GetString(21615)))
		ds.Tables(1).Columns.Add(dc)
		dc = New DataColumn(StringTable.GetString(31168), Type.GetType(StringTable.GetString(21615)))
		ds.Tables(1).Columns.Add(dc)
		dc = New DataColumn(StringTable.GetString(108820), Type.GetType(StringTable.GetString(21615)))
		ds.Tables(1).Columns.Add(dc)
		dc = New DataColumn(StringTable.GetString(119336), Type.GetType(StringTable.GetString(21615)))
		ds.Tables(1).Columns.Add(dc)
		dc = New DataColumn(StringTable.GetString(119156), Type.GetType(StringTable.GetString(21615)))
		ds.Tables(1).Columns.Add(dc)
		dc = New DataColumn(StringTable.GetString(119171), Type.GetType(StringTable.GetString(21615)))
		ds.Tables(1).Columns.Add(dc)
		dc = New DataColumn(StringTable.GetString(119198), Type.GetType(StringTable.GetString(21615)))
		ds.Tables(1).Columns.Add(dc)

		' Counts are taken once after loading and serve as loop bounds throughout. No rows are
		' added or removed later, so they stay valid.
		itemcnt = ds.Tables(0).Rows.Count
		cntx = ds.Tables(1).Rows.Count
		'=================================================================
		Dim xmlcolindex As New ArrayList()
		' These local lists gather each row's 115678, 119473 and 119482 values, first in line
		' order and then for options whose 119482 value is positive.
		Dim xmlitemnosc As New ArrayList()
		Dim xmlqtysc As New ArrayList()
		'=================================================================
		For cnt1 = 0 To itemcnt - 1
			' Every line row passes through this loop once in load order, so index i of each
			' class-level list appended below describes line i.
			xmlcolindex.Add(checkNullN(ds.Tables(0).Rows(cnt1)(StringTable.GetString(115678))))
			xmlitemnosc.Add(ds.Tables(0).Rows(cnt1)(StringTable.GetString(119473)))
			xmlqtysc.Add(ds.Tables(0).Rows(cnt1)(StringTable.GetString(119482)))
			' Image markup is built only when hidecimg differs from 486 and the row has an image
			' value. A value already containing the 107287 text, compared in lower case, is used
			' as is; otherwise pdimagesurl is put in front.
			If hidecimg <> StringTable.GetString(486) Then
				smsg = checkNull(ds.Tables(0).Rows(cnt1)(StringTable.GetString(31207)))
				If InStr(LCase(smsg), StringTable.GetString(107287)) <> 0 Then
					vpn = smsg
				Else
					vpn = pdimagesurl & smsg
				End If
				If Not (smsg = "") Then
					itemurl = getitemurl(checkNullN(ds.Tables(0).Rows(cnt1)(StringTable.GetString(119482))), checkNull(ds.Tables(0).Rows(cnt1)(StringTable.GetString(119497))), checkNull(ds.Tables(0).Rows(cnt1)(StringTable.GetString(107272))))
					' The item name is HTML-encoded before going into the markup, while itemurl,
					' vpn and the size settings are inserted as they are.
					ds.Tables(0).Rows(cnt1)(StringTable.GetString(107253)) = StringTable.GetString(63479) & itemurl & StringTable.GetString(6704) & vpn & StringTable.GetString(86136) & dohtmlencode(ds.Tables(0).Rows(cnt1)(StringTable.GetString(119497))) & StringTable.GetString(119508) & cimgwidth & StringTable.GetString(20465) & cimgheight & StringTable.GetString(119549)
				End If
			End If
			ds.Tables(0).Rows(cnt1)(StringTable.GetString(119156)) = ds.Tables(0).Rows(cnt1)(StringTable.GetString(119473)) & ""
			screenprice = ds.Tables(0).Rows(cnt1)(StringTable.GetString(119562)) * ds.Tables(0).Rows(cnt1)(StringTable.GetString(119473))
			opcnt = ""
			For cnt2 = 0 To cntx - 1
				If ds.Tables(0).Rows(cnt1)(StringTable.GetString(119074)) = ds.Tables(1).Rows(cnt2)(StringTable.GetString(119426)) Then
					screenprice = screenprice + (ds.Tables(1).Rows(cnt2)(StringTable.GetString(119562)) * ds.Tables(1).Rows(cnt2)(StringTable.GetString(119473)))
					opcnt = StringTable.GetString(1408)
				End If
			Next
			' A positive 119575 value links the button to a secure URL built from that value.
			' Otherwise the name gets a plain suffix, and only lines with at least one matching
			' option get a button pointing at the item URL with the 119473 value, the 66969 value
			' and cartid.
			If checkNullN(ds.Tables(0).Rows(cnt1)(StringTable.GetString(119575))) > 0 Then
				ds.Tables(0).Rows(cnt1)(StringTable.GetString(85433)) = getsystext(StringTable.GetString(119590))
				ds.Tables(0).Rows(cnt1)(StringTable.GetString(107136)) = getButton(StringTable.GetString(119603), "", _secureBaseUrl & StringTable.GetString(119618) & ds.Tables(0).Rows(cnt1)(StringTable.GetString(119575)) & StringTable.GetString(119661), "")
			Else
				ds.Tables(0).Rows(cnt1)(StringTable.GetString(85433)) = dohtmlencode(ds.Tables(0).Rows(cnt1)(StringTable.GetString(119497))) & StringTable.GetString(119682)
				If opcnt = StringTable.GetString(1408) Then
					itemurl = getitemurl(checkNullN(ds.Tables(0).Rows(cnt1)(StringTable.GetString(119482))), checkNull(ds.Tables(0).Rows(cnt1)(StringTable.GetString(119497))), checkNull(ds.Tables(0).Rows(cnt1)(StringTable.GetString(107272))))
					' When itemurl already contains the 66880 text, the appended parameters get a
					' different joiner than when it does not.
					If InStr(itemurl, StringTable.GetString(66880)) > 0 Then
						itemurl = itemurl & StringTable.GetString(24843)
					Else
						itemurl = itemurl & StringTable.GetString(66880)
					End If
					ds.Tables(0).Rows(cnt1)(StringTable.GetString(107136)) = getButton(StringTable.GetString(119603), "", itemurl & StringTable.GetString(119693) & ds.Tables(0).Rows(cnt1)(StringTable.GetString(119473)) & StringTable.GetString(109790) & ds.Tables(0).Rows(cnt1)(StringTable.GetString(66969)) & StringTable.GetString(109815) & cartid, "")
				End If
			End If
			ds.Tables(0).Rows(cnt1)(StringTable.GetString(107157)) = getButton(StringTable.GetString(119702), "", _secureBaseUrl & StringTable.GetString(119717) & ds.Tables(0).Rows(cnt1)(StringTable.GetString(66969)), "")
			ds.Tables(0).Rows(cnt1)(StringTable.GetString(119131)) = getButton(StringTable.GetString(119782), "", "", StringTable.GetString(119795))
			' 119198 is the line total without options and 119171 the single unit value. 119246
			' and 119267 hold the total with options as currency and as a plain number, and 119227
			' holds that total per unit.
			ds.Tables(0).Rows(cnt1)(StringTable.GetString(119198)) = showcurr(ds.Tables(0).Rows(cnt1)(StringTable.GetString(119562)) * ds.Tables(0).Rows(cnt1)(StringTable.GetString(119473)))
			ds.Tables(0).Rows(cnt1)(StringTable.GetString(119171)) = showcurr(ds.Tables(0).Rows(cnt1)(StringTable.GetString(119562)))
			ds.Tables(0).Rows(cnt1)(StringTable.GetString(119246)) = showcurr(screenprice)
			ds.Tables(0).Rows(cnt1)(StringTable.GetString(119267)) = shownum(screenprice)
			ds.Tables(0).Rows(cnt1)(StringTable.GetString(119227)) = showcurr(screenprice / ds.Tables(0).Rows(cnt1)(StringTable.GetString(119473)))
			If opcnt = StringTable.GetString(1408) Then
				ds.Tables(0).Rows(cnt1)(StringTable.GetString(119300)) = getsystext(StringTable.GetString(119818))
			End If
			' 119325 numbers lines from 1, and the two strings built next embed the same number,
			' so each line's generated strings are distinct by position.
			ds.Tables(0).Rows(cnt1)(StringTable.GetString(119325)) = cnt1 + 1
			ds.Tables(0).Rows(cnt1)(StringTable.GetString(115665)) = shownum(ds.Tables(0).Rows(cnt1)(StringTable.GetString(119473)))
			ds.Tables(0).Rows(cnt1)(StringTable.GetString(31168)) = dohtmlencode(ds.Tables(0).Rows(cnt1)(StringTable.GetString(119831))) & StringTable.GetString(119682)
			ds.Tables(0).Rows(cnt1)(StringTable.GetString(119353)) = StringTable.GetString(119846) & cnt1 + 1 & StringTable.GetString(24837) & StringTable.GetString(119885) & StringTable.GetString(24837) & StringTable.GetString(119898) & StringTable.GetString(24837) & StringTable.GetString(119911) & StringTable.GetString(24837) & ds.Tables(0).Rows(cnt1)(StringTable.GetString(119482)) & Chr(34) & StringTable.GetString(22151)
			ds.Tables(0).Rows(cnt1)(StringTable.GetString(119378)) = StringTable.GetString(119926) & cnt1 + 1 & StringTable.GetString(24837) & StringTable.GetString(119885) & StringTable.GetString(24837) & StringTable.GetString(119898) & StringTable.GetString(24837) & StringTable.GetString(119911) & StringTable.GetString(24837) & ds.Tables(0).Rows(cnt1)(StringTable.GetString(66969)) & Chr(34) & StringTable.GetString(22151)

			' 119401 joins the encoded 119963 and 119974 values with the 20878 separator. If
			' 119963 is empty, checkNull turns the still-null column into an empty string, so the
			' result starts with the separator.
			If Not (checkNull(ds.Tables(0).Rows(cnt1)(StringTable.GetString(119963))) = "") Then
				ds.Tables(0).Rows(cnt1)(StringTable.GetString(119401)) = dohtmlencode(ds.Tables(0).Rows(cnt1)(StringTable.GetString(119963)))
			End If

			If Not (checkNull(ds.Tables(0).Rows(cnt1)(StringTable.GetString(119974))) = "") Then
				ds.Tables(0).Rows(cnt1)(StringTable.GetString(119401)) = checkNull(ds.Tables(0).Rows(cnt1)(StringTable.GetString(119401))) & StringTable.GetString(20878) & dohtmlencode(ds.Tables(0).Rows(cnt1)(StringTable.GetString(119974)))
			End If
			'ADDED FOR THE ORDER XML
			xmlid.Add(ds.Tables(0).Rows(cnt1)(StringTable.GetString(119074)))
			' This method only appends to these class-level lists and never clears them, so they
			' accumulate across calls on the same instance unless something else resets them.
			xmlitemno.Add(ds.Tables(0).Rows(cnt1)(StringTable.GetString(119831)) & "")
			'=====================added for order xml======================
			xmlprice.Add(screenprice / ds.Tables(0).Rows(cnt1)(StringTable.GetString(119473)))
			ItemQuantities.Add(ds.Tables(0).Rows(cnt1)(StringTable.GetString(119473)))
			xmltaxable.Add(ds.Tables(0).Rows(cnt1)(StringTable.GetString(119997)) & "")
			' Lines with a positive 119575 value get the fixed tax code 120014 instead of their
			' own 120025 value. Every line's tax entry starts at 0.
			If checkNullN(ds.Tables(0).Rows(cnt1)(StringTable.GetString(119575))) > 0 Then
				xmltaxcode.Add(StringTable.GetString(120014))
			Else
				xmltaxcode.Add(ds.Tables(0).Rows(cnt1)(StringTable.GetString(120025)) & "")
			End If
			xmltax.Add(0)
			'=========================================
		Next
		'================show options for item================
		For cnt2 = 0 To cntx - 1
			' Options with a positive 119482 value are labeled with their encoded 119497 value and
			' added to the local lists. Otherwise the label is the encoded 119963 value, and
			' 108820 shows either the fixed 120042 text in demo mode (only when 119974 is
			' non-empty) or the encoded 119974 value.
			If ds.Tables(1).Rows(cnt2)(StringTable.GetString(119482)) > 0 Then
				xmlcolindex.Add(checkNullN(ds.Tables(1).Rows(cnt2)(StringTable.GetString(115678))))
				xmlitemnosc.Add(ds.Tables(1).Rows(cnt2)(StringTable.GetString(119473)))
				xmlqtysc.Add(checkNullN(ds.Tables(1).Rows(cnt2)(StringTable.GetString(119482))))
				ds.Tables(1).Rows(cnt2)(StringTable.GetString(119452)) = dohtmlencode(ds.Tables(1).Rows(cnt2)(StringTable.GetString(119497))) & StringTable.GetString(119682)
			ElseIf (demomode = StringTable.GetString(491)) Then
				ds.Tables(1).Rows(cnt2)(StringTable.GetString(119452)) = dohtmlencode(ds.Tables(1).Rows(cnt2)(StringTable.GetString(119963)))
				If Not (checkNull(ds.Tables(1).Rows(cnt2)(StringTable.GetString(119974))) = "") Then
					ds.Tables(1).Rows(cnt2)(StringTable.GetString(108820)) = dooptionalhtmlencode(StringTable.GetString(120042))
				End If
			Else
				ds.Tables(1).Rows(cnt2)(StringTable.GetString(119452)) = dohtmlencode(ds.Tables(1).Rows(cnt2)(StringTable.GetString(119963)))
				ds.Tables(1).Rows(cnt2)(StringTable.GetString(108820)) = dooptionalhtmlencode(ds.Tables(1).Rows(cnt2)(StringTable.GetString(119974)))
			End If
			ds.Tables(1).Rows(cnt2)(StringTable.GetString(31168)) = ds.Tables(1).Rows(cnt2)(StringTable.GetString(119831)) & StringTable.GetString(119682)
			' A zero 119473 value blanks the option's quantity and price columns. Any other value
			' fills them the same way as for lines.
			If ds.Tables(1).Rows(cnt2)(StringTable.GetString(119473)) = 0 Then
				ds.Tables(1).Rows(cnt2)(StringTable.GetString(119156)) = ""
				ds.Tables(1).Rows(cnt2)(StringTable.GetString(119198)) = ""
				ds.Tables(1).Rows(cnt2)(StringTable.GetString(119171)) = ""
			Else
				ds.Tables(1).Rows(cnt2)(StringTable.GetString(119156)) = ds.Tables(1).Rows(cnt2)(StringTable.GetString(119473)) & ""
				ds.Tables(1).Rows(cnt2)(StringTable.GetString(119198)) = showcurr(ds.Tables(1).Rows(cnt2)(StringTable.GetString(119562)) * ds.Tables(1).Rows(cnt2)(StringTable.GetString(119473)))
				ds.Tables(1).Rows(cnt2)(StringTable.GetString(119171)) = showcurr(ds.Tables(1).Rows(cnt2)(StringTable.GetString(119562)))
			End If
		Next
		' inventoryerror is reset to 2096 on every call and becomes 491 only when a row below is
		' flagged.
		inventoryerror = StringTable.GetString(2096)
		' The check runs only in cart mode with stopoos equal to 486. The loops search
		' inverrordetail rather than the returned invstatus, so they see whatever inverrordetail
		' holds once checkinventory has run.
		If stopoos = StringTable.GetString(486) And sqlstatus = StringTable.GetString(108659) Then
			Dim invstatus As String = checkinventory(cartid)
			For cnt3 = 0 To itemcnt - 1
				' Wrapping the value in 9685 on both sides lets InStr match whole entries only, so
				' 12 is not found inside 112. This holds as long as inverrordetail wraps its
				' entries the same way and the delimiter never appears inside values.
				invitem = StringTable.GetString(9685) & ds.Tables(0).Rows(cnt3)(StringTable.GetString(66969)) & StringTable.GetString(9685)
				If (InStr(inverrordetail, invitem) > 0) Then
					ds.Tables(0).Rows(cnt3)(StringTable.GetString(119336)) = StringTable.GetString(120083)
					inventoryerror = StringTable.GetString(491)
				End If
			Next
			For cnt3 = 0 To cntx - 1
				invitem = StringTable.GetString(9685) & ds.Tables(1).Rows(cnt3)(StringTable.GetString(66969)) & StringTable.GetString(9685)
				If (InStr(inverrordetail, invitem) > 0) Then
					ds.Tables(1).Rows(cnt3)(StringTable.GetString(119336)) = StringTable.GetString(120083)
					inventoryerror = StringTable.GetString(491)
					' A flagged option also flags its parent line, found by matching the line's
					' 66969 value to the option's 119439 value. A line therefore shows the flag
					' even when only one of its options is flagged.
					For cnt6 = 0 To itemcnt - 1
						If (ds.Tables(0).Rows(cnt6)(StringTable.GetString(66969)) = ds.Tables(1).Rows(cnt3)(StringTable.GetString(119439))) Then
							ds.Tables(0).Rows(cnt6)(StringTable.GetString(119336)) = StringTable.GetString(120083)
						End If
					Next
				End If
			Next
		End If
		' createConstraints is False, so the relation adds no unique or foreign-key constraints.
		' Duplicate keys or options with no matching line raise no error, and unmatched options
		' are simply unreachable from the view.
		idrel = New DataRelation(StringTable.GetString(120140), ds.Tables(StringTable.GetString(119048)).Columns(StringTable.GetString(119074)), ds.Tables(StringTable.GetString(119059)).Columns(StringTable.GetString(119426)), False)
		ds.Relations.Add(idrel)
		' The view covers only the line table; each line's options are reached through the 120140
		' relation, for example with DataRowView.CreateChildView.
		DV = New DataView(ds.Tables(StringTable.GetString(119048)))
		Return (DV)
	End Function

End Class
End Namespace
