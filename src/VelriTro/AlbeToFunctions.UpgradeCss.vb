' Moves legacy page-background and border-colour settings out of the "setup" section of setupxml
' into their own sections, then blanks the old keys and reloads setupxml. The work runs in strict
' phases: all values are read into page fields, the reader is closed, the new sections are written
' and saved one at a time, and only then are the old keys overwritten. Each write follows the same
' cycle of OpenSetupDataWriter, AddData and SaveData. Finally setupxml is read back from a data
' reader.
Imports System
Imports System.IO
Imports System.Data.OleDb

Imports System.Web.Mail
Imports System.Text
Imports System.Web
Imports System.Web.UI.Page
Imports System.Xml
Imports System.Security.Cryptography
Imports System.Web.UI.WebControls
Imports App.Resources


Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page



    Sub upgradecss()

        Dim tmpfile As String


        ' All twelve legacy values must be captured here, before any writer runs, because the same
        ' keys in "setup" are overwritten with empty strings further down; reading them later
        ' would only return the blanks.
        OpenSetupDataReader("setupxml", "setup")
        pgbackimg = ReadData("pgbackimg")
        pgbackrep = ReadData("pgbackrep")
        pgbackpos = ReadData("pgbackpos")

        bordbanner1 = fixcolor(ReadData("bordbanner1"))
        bordbanner2 = fixcolor(ReadData("bordbanner2"))
        bordbanner3 = fixcolor(ReadData("bordbanner3"))
        bordbanner4 = fixcolor(ReadData("bordbanner4"))
        bordbanner5 = fixcolor(ReadData("bordbanner5"))

        bordsecbot = fixcolor(readdata("bordsecbot"))
        bordsectop = fixcolor(readdata("bordsectop"))

        hdbordcolor = fixcolor(ReadData("hdbordcolor"))
        hdsecbord = fixcolor(ReadData("hdsecbord"))

        ' This closes the read phase; from here on the method only writes sections until the final
        ' reload.
        CloseData()

        'start writing the new file

        OpenSetupDataWriter("setupxml", "setupcss")

        ' The background choice is binary. A non-empty image name writes four entries: a mode
        ' entry, then the image, repeat and position. An empty name writes only the mode entry
        ' with a different value, so repeat and position are not carried over when there is no
        ' image.
        If NOT pgbackimg = "" Then
            AddData(StringTable.GetString(76171), StringTable.GetString(25529), StringTable.GetString(24288))
            AddData(StringTable.GetString(78534), pgbackimg, StringTable.GetString(24288))
            AddData(StringTable.GetString(78659), pgbackrep, StringTable.GetString(24288))
            AddData(StringTable.GetString(78717), pgbackpos, StringTable.GetString(24288))
        Else
            AddData(StringTable.GetString(76171), StringTable.GetString(9299), StringTable.GetString(24288))
        End If

        ' setupcss is saved before the next OpenSetupDataWriter call switches to a different
        ' section.
        tmpfile = SaveData()

        ' Each border colour gets its own section holding a single "color" entry, written only
        ' when the fixcolor result is non-empty. For example, an empty bordsecbot means no
        ' setupsecbot section is written on this run.
        If NOT bordsecbot = "" Then
            OpenSetupDataWriter("setupxml", "setupsecbot")
            AddData("color", bordsecbot, StringTable.GetString(24288))
            tmpfile = SaveData()
        End If

        If NOT bordsectop = "" Then
            OpenSetupDataWriter("setupxml", "setupsectop")
            AddData("color", bordsectop, StringTable.GetString(24288))
            tmpfile = SaveData()
        End If

        If NOT bordbanner1 = "" Then
            OpenSetupDataWriter("setupxml", "setupbnr1")
            AddData("color", bordbanner1, StringTable.GetString(24288))
            tmpfile = SaveData()
        End If
        If NOT bordbanner2 = "" Then
            OpenSetupDataWriter("setupxml", "setupbnr2")
            AddData("color", bordbanner2, StringTable.GetString(24288))
            tmpfile = SaveData()
        End If
        If NOT bordbanner3 = "" Then
            OpenSetupDataWriter("setupxml", "setupbnr3")
            AddData("color", bordbanner3, StringTable.GetString(24288))
            tmpfile = SaveData()
        End If
        If NOT bordbanner4 = "" Then
            OpenSetupDataWriter("setupxml", "setupbnr4")
            AddData("color", bordbanner4, StringTable.GetString(24288))
            tmpfile = SaveData()
        End If
        If NOT bordbanner5 = "" Then
            OpenSetupDataWriter("setupxml", "setupbnr5")
            AddData("color", bordbanner5, StringTable.GetString(24288))
            tmpfile = SaveData()
        End If

        If NOT hdbordcolor = "" Then
            OpenSetupDataWriter("setupxml", "setuphdcolor")
            AddData("color", hdbordcolor, StringTable.GetString(24288))
            tmpfile = SaveData()
        End If
        If NOT hdsecbord = "" Then
            OpenSetupDataWriter("setupxml", "setupsecbord")
            AddData("color", hdsecbord, StringTable.GetString(24288))
            tmpfile = SaveData()
        End If

        ' Blanking the legacy keys comes last, so their values already exist in the new sections
        ' before they are cleared here.
        OpenSetupDataWriter("setupxml", "setup")
        AddData("pgbackimg", "", StringTable.GetString(24288))
        AddData("pgbackrep", "", StringTable.GetString(24288))
        AddData("pgbackpos", "", StringTable.GetString(24288))
        AddData("bordbanner1", "", StringTable.GetString(24288))
        AddData("bordbanner2", "", StringTable.GetString(24288))
        AddData("bordbanner3", "", StringTable.GetString(24288))
        AddData("bordbanner4", "", StringTable.GetString(24288))
        AddData("bordbanner5", "", StringTable.GetString(24288))
        AddData("bordsecbot", "", StringTable.GetString(24288))
        AddData("bordsectop", "", StringTable.GetString(24288))
        AddData("hdbordcolor", "", StringTable.GetString(24288))
        AddData("hdsecbord", "", StringTable.GetString(24288))
        tmpfile = SaveData()

        ' setupxml is replaced only if the reader returns a row; otherwise the field keeps the
        ' value it had before this method ran.
        OpenDataReader(StringTable.GetString(71701))
        If ReadDataItem.Read() Then
            setupxml = ReadData("data.xml")
        End If
        CloseData()


    End Sub


End Class
End Namespace
