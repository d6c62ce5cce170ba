Imports System.Xml
Imports System.Text
Imports System.Net.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Web.HttpContext
Imports System.Web.Mail
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Math
Imports System.Net
Imports App.Resources

Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page

    Sub LoadAlbeTo()
        MasterFunctions = New WELMENIX.PDMasterFunctions
        adminlevel = -1
        getConfigSettings()
        MasterFunctions.LoadAlbeToMaster()

        custpricelevel = getcookie(StringTable.GetString(50412)) & ""
        If IsNumeric(getcookie(StringTable.GetString(50425))) Then
            custpricedisc = getcookie(StringTable.GetString(50425))
        Else
            custpricedisc = 0
        End If

        Dim pagenamebefore As String = System.Web.HttpContext.Current.Request.ServerVariables(StringTable.GetString(498))

        If InStr(pagenamebefore, StringTable.GetString(2142) & pdmobilefolder) <> 0 Then thisismobilepage = 1

        pdloadfromcache = System.Web.HttpContext.Current.Cache(StringTable.GetString(50436))
        Dim readersql As String
        If pdloadfromcache = StringTable.GetString(1408) Then
            readersql = StringTable.GetString(50467)
        Else
            readersql = StringTable.GetString(50562)
        End If
        OpenDataReader(readersql)
        If CallByName(ReadDataItem, StringTable.GetString(1488), CallType.Get) Then
            cacheen = ReadDataN(StringTable.GetString(28422))
            setupxml = ReadData(StringTable.GetString(1497))
            langxml = ReadData(StringTable.GetString(1514))
            If pdloadfromcache = StringTable.GetString(1408) Then
                slogan_html = System.Web.HttpContext.Current.Cache(StringTable.GetString(28538))
                banner1_html = System.Web.HttpContext.Current.Cache(StringTable.GetString(51090))
                banner2_html = System.Web.HttpContext.Current.Cache(StringTable.GetString(51105))
                banner3_html = System.Web.HttpContext.Current.Cache(StringTable.GetString(51120))
                banner4_html = System.Web.HttpContext.Current.Cache(StringTable.GetString(51135))
                htmlud1 = System.Web.HttpContext.Current.Cache(StringTable.GetString(51150))
                htmlud2 = System.Web.HttpContext.Current.Cache(StringTable.GetString(51165))
                htmlud3 = System.Web.HttpContext.Current.Cache(StringTable.GetString(51180))
                htmlud4 = System.Web.HttpContext.Current.Cache(StringTable.GetString(51195))
                htmlud5 = System.Web.HttpContext.Current.Cache(StringTable.GetString(51210))
                htmlud6 = System.Web.HttpContext.Current.Cache(StringTable.GetString(51225))
                htmlud7 = System.Web.HttpContext.Current.Cache(StringTable.GetString(51240))
                htmlud8 = System.Web.HttpContext.Current.Cache(StringTable.GetString(51255))
                htmlud9 = System.Web.HttpContext.Current.Cache(StringTable.GetString(51270))
                htmlud10 = System.Web.HttpContext.Current.Cache(StringTable.GetString(51285))
                mobbanner1_html = System.Web.HttpContext.Current.Cache(StringTable.GetString(51302))
                mobbanner2_html = System.Web.HttpContext.Current.Cache(StringTable.GetString(51323))
            Else
                slogan_html = ReadData(StringTable.GetString(28538)) & StringTable.GetString(51344)
                banner1_html = ReadData(StringTable.GetString(51090)) & StringTable.GetString(51344)
                banner2_html = ReadData(StringTable.GetString(51105)) & StringTable.GetString(51344)
                banner3_html = ReadData(StringTable.GetString(51120)) & StringTable.GetString(51344)
                banner4_html = ReadData(StringTable.GetString(51135)) & StringTable.GetString(51344)
                htmlud1 = ReadData(StringTable.GetString(51150))
                htmlud2 = ReadData(StringTable.GetString(51165))
                htmlud3 = ReadData(StringTable.GetString(51180))
                htmlud4 = ReadData(StringTable.GetString(51195))
                htmlud5 = ReadData(StringTable.GetString(51210))
                htmlud6 = ReadData(StringTable.GetString(51225))
                htmlud7 = ReadData(StringTable.GetString(51240))
                htmlud8 = ReadData(StringTable.GetString(51255))
                htmlud9 = ReadData(StringTable.GetString(51270))
                htmlud10 = ReadData(StringTable.GetString(51285))
                mobbanner1_html = ReadData(StringTable.GetString(51302))
                mobbanner2_html = ReadData(StringTable.GetString(51323))
                If cacheen = 0 Then
                    System.Web.HttpContext.Current.Cache(StringTable.GetString(28538)) = slogan_html
                    System.Web.HttpContext.Current.Cache(StringTable.GetString(51090)) = banner1_html
                    System.Web.HttpContext.Current.Cache(StringTable.GetString(51105)) = banner2_html
                    System.Web.HttpContext.Current.Cache(StringTable.GetString(51120)) = banner3_html
                    System.Web.HttpContext.Current.Cache(StringTable.GetString(51135)) = banner4_html
                    System.Web.HttpContext.Current.Cache(StringTable.GetString(51150)) = htmlud1
                    System.Web.HttpContext.Current.Cache(StringTable.GetString(51165)) = htmlud2
                    System.Web.HttpContext.Current.Cache(StringTable.GetString(51180)) = htmlud3
                    System.Web.HttpContext.Current.Cache(StringTable.GetString(51195)) = htmlud4
                    System.Web.HttpContext.Current.Cache(StringTable.GetString(51210)) = htmlud5
                    System.Web.HttpContext.Current.Cache(StringTable.GetString(51225)) = htmlud6
                    System.Web.HttpContext.Current.Cache(StringTable.GetString(51240)) = htmlud7
                    System.Web.HttpContext.Current.Cache(StringTable.GetString(51255)) = htmlud8
                    System.Web.HttpContext.Current.Cache(StringTable.GetString(51270)) = htmlud9
                    System.Web.HttpContext.Current.Cache(StringTable.GetString(51285)) = htmlud10
                    System.Web.HttpContext.Current.Cache(StringTable.GetString(51302)) = mobbanner1_html
                    System.Web.HttpContext.Current.Cache(StringTable.GetString(51323)) = mobbanner2_html
                    System.Web.HttpContext.Current.Cache(StringTable.GetString(50436)) = StringTable.GetString(1408)
                End If
            End If
        End If
        CloseData()
        If cacheen = 1 Then
            If pdloadfromcache = StringTable.GetString(1408) Then
                ' clear the albeto cache.
                clearpdshopcache()
            End If
            pdloadfromcache = StringTable.GetString(2182)
        End If

        langxmldoc = New System.Xml.XmlDocument()
        langxmldoc.LoadXml(langxml)

        OpenSetupDataReader(StringTable.GetString(1497), StringTable.GetString(1529))
        fixnuminsql = ReadData(StringTable.GetString(1597))
        curdec1 = ReadData(StringTable.GetString(1687))
        curdec2 = ReadData(StringTable.GetString(1702))
        cursep1 = ReadData(StringTable.GetString(1717))
        cursym1 = ReadData(StringTable.GetString(1732))
        cursym2 = ReadData(StringTable.GetString(1747))
        primarycurdec1 = ReadData(StringTable.GetString(1687))
        primarycurdec2 = ReadData(StringTable.GetString(1702))
        primarycursep1 = ReadData(StringTable.GetString(1717))
        primarycursym1 = ReadData(StringTable.GetString(1732))
        primarycursym2 = ReadData(StringTable.GetString(1747))
        dateplaces1 = ReadData(StringTable.GetString(1762))
        dateplaces2 = ReadData(StringTable.GetString(1785))
        datesep1 = ReadData(StringTable.GetString(1808))
        datesep2 = ReadData(StringTable.GetString(1825))
        disc2en = ReadDataN(StringTable.GetString(51361))
        discen = ReadDataN(StringTable.GetString(51376))
        downen = ReadDataN(StringTable.GetString(51389))
        emailserver = ReadData(StringTable.GetString(51402))
        emailport = ReadData(StringTable.GetString(51425))
        emailssl = ReadData(StringTable.GetString(51444))
        emailadmin = ReadData(StringTable.GetString(51461))
        gatewayen = ReadData(StringTable.GetString(51482))
        giften = ReadDataN(StringTable.GetString(51501))
        giftauto = ReadDataN(StringTable.GetString(51514))
        gifteonly = ReadDataN(StringTable.GetString(51531))
        giftopt = ReadData(StringTable.GetString(51550))
        hidecc = ReadDataN(StringTable.GetString(51565))
        keywords = ReadData(StringTable.GetString(51578))
        maxiptrx = ReadDataN(StringTable.GetString(51595))
        maxtrx = ReadDataN(StringTable.GetString(51612))
        nosave = ReadData(StringTable.GetString(51625))
        numdec1 = ReadData(StringTable.GetString(1842))
        numdec2 = ReadData(StringTable.GetString(1857))
        numsep1 = ReadData(StringTable.GetString(1872))
        oosmess = ReadData(StringTable.GetString(51638))
        oosthresh = ReadDataN(StringTable.GetString(51653))
        SortOrder = ReadData(StringTable.GetString(51672))
        ord2 = ReadData(StringTable.GetString(51681))
        ord3 = ReadData(StringTable.GetString(51690))
        ord4 = ReadData(StringTable.GetString(51699))
        ord5 = ReadData(StringTable.GetString(51708))
        ord6 = ReadData(StringTable.GetString(51717))
        ord7 = ReadData(StringTable.GetString(51726))
        ord8 = ReadData(StringTable.GetString(51735))
        orderminimum = ReadDataN(StringTable.GetString(51744))
        pdsslurl = ReadData(StringTable.GetString(1551))
        pdurl = ReadData(StringTable.GetString(1564))
        pdver = ReadData(StringTable.GetString(51761))
        showoos = ReadData(StringTable.GetString(51772))
        sitedesc = ReadData(StringTable.GetString(51787))
        skipcurrfmt = ReadData(StringTable.GetString(1620))
        skipdatefmt = ReadData(StringTable.GetString(1643))
        SkipNumberFormat = ReadData(StringTable.GetString(1666))
        smtpauthen = ReadData(StringTable.GetString(51804))
        smtpauthpass = ReadData(StringTable.GetString(51825))
        smtpauthuser = ReadData(StringTable.GetString(51850))
        passemail = ReadData(StringTable.GetString(51875))
        email5en = ReadData(StringTable.GetString(51894))
        stopoos = ReadData(StringTable.GetString(51911))
        storename = ReadData(StringTable.GetString(51926))
        pagetitle = ReadData(StringTable.GetString(51945))
        urlen = ReadData(StringTable.GetString(1586))
        urlfix = ReadDataN(StringTable.GetString(51956))
        useoz = ReadDataN(StringTable.GetString(51969))
        wishen = ReadDataN(StringTable.GetString(51980))
        reviewen = ReadData(StringTable.GetString(51993))
        reviewapp = ReadData(StringTable.GetString(52010))
        reviewmax = ReadDataN(StringTable.GetString(52029))
        checkoutflow = ReadDataN(StringTable.GetString(52048))
        shopflow = ReadDataN(StringTable.GetString(52073))
        shopcrumbs = ReadData(StringTable.GetString(52090))
        googleanon = ReadData(StringTable.GetString(52111))
        googleanprof = ReadData(StringTable.GetString(52132))
        optinen = ReadData(StringTable.GetString(52157))
        defaultstate = ReadData(StringTable.GetString(52172))
        defaultcountry = ReadData(StringTable.GetString(52197))
        autostlist = ReadDataN(StringTable.GetString(52226))
        googletranson = ReadData(StringTable.GetString(52247))
        googletranslang = ReadData(StringTable.GetString(52274))
        minicarten = ReadData(StringTable.GetString(52305))
        mobileon = ReadData(StringTable.GetString(52326))
        hidemobilebanners = ReadData(StringTable.GetString(52343))
        hidemobilelinks = ReadData(StringTable.GetString(52378))
        mobileinc = ReadData(StringTable.GetString(52409))
        mobileinc_string = ReadData(StringTable.GetString(52428))
        mobileexc = ReadData(StringTable.GetString(52461))
        mobileexc_string = ReadData(StringTable.GetString(52480))
        mobilefs = ReadData(StringTable.GetString(52513))
        urlrewriteon = ReadData(StringTable.GetString(52530))
        facelikeon = ReadData(StringTable.GetString(52555))
        facetwitimg = ReadData(StringTable.GetString(52576))
        twitshareon = ReadData(StringTable.GetString(52599))
        facepageon = ReadData(StringTable.GetString(52622))
        twitpageon = ReadData(StringTable.GetString(52643))
        facepageurl = ReadData(StringTable.GetString(52664))
        twitpageurl = ReadData(StringTable.GetString(52687))
        googlepluson = ReadData(StringTable.GetString(52710))
        pinterestfollowon = ReadData(StringTable.GetString(52735))
        pinterestpinon = ReadData(StringTable.GetString(52770))
        pinteresturl = ReadData(StringTable.GetString(52799))
        pinteresttext = ReadData(StringTable.GetString(52826))
        clickterms = ReadData(StringTable.GetString(52853))
        compen = ReadDataN(StringTable.GetString(52874))
        tcen = ReadDataN(StringTable.GetString(52887))
        tcaven = ReadDataN(StringTable.GetString(52896))
        tccap = ReadDataN(StringTable.GetString(52909))
        notes3en = ReadDataN(StringTable.GetString(52920))
        notes4en = ReadDataN(StringTable.GetString(52937))
        notes5en = ReadDataN(StringTable.GetString(52954))
        If ReadData(StringTable.GetString(52971)) = StringTable.GetString(486) And ReadData(StringTable.GetString(52980)) = StringTable.GetString(486) And shopdemomode <> StringTable.GetString(491) Then
            savecardcodes = StringTable.GetString(486)
        End If
        multicurren = ReadData(StringTable.GetString(52991))
        curr0a = ReadData(StringTable.GetString(53014))
        curr1 = ReadData(StringTable.GetString(53027))
        curr1a = ReadData(StringTable.GetString(53038))
        curr2 = ReadData(StringTable.GetString(53051))
        curr2a = ReadData(StringTable.GetString(53062))
        curr3 = ReadData(StringTable.GetString(53075))
        curr3a = ReadData(StringTable.GetString(53086))
        curr4 = ReadData(StringTable.GetString(53099))
        curr4a = ReadData(StringTable.GetString(53110))
        If multicurren = "" Then
            currrate = 1
        ElseIf multicurren = StringTable.GetString(486) Then
            ' Use Cookie
            newcurrid = getform(StringTable.GetString(53123))
            If IsNumeric(newcurrid) Then
                saveCookie(StringTable.GetString(53123), newcurrid, 0)
                currid = newcurrid
            Else
                currid = getcookie(StringTable.GetString(53123))
            End If
            If currid = "" Or currid = StringTable.GetString(9299) Then
                currid = StringTable.GetString(9299)
                currid0 = StringTable.GetString(53136)
                currrate = 1
            ElseIf currid = StringTable.GetString(29362) Then
                SkipNumberFormat = StringTable.GetString(2182)
                currid1 = StringTable.GetString(53136)
                curdec1 = ReadData(StringTable.GetString(53155))
                cursep1 = ReadData(StringTable.GetString(53168))
                cursym1 = ReadData(StringTable.GetString(53181))
                cursym2 = ReadData(StringTable.GetString(53194))
                currrate = ReadDataN2(StringTable.GetString(53207))
            ElseIf currid = StringTable.GetString(29365) Then
                SkipNumberFormat = StringTable.GetString(2182)
                currid2 = StringTable.GetString(53136)
                curdec1 = ReadData(StringTable.GetString(53220))
                cursep1 = ReadData(StringTable.GetString(53233))
                cursym1 = ReadData(StringTable.GetString(53246))
                cursym2 = ReadData(StringTable.GetString(53259))
                currrate = ReadDataN2(StringTable.GetString(53272))
            ElseIf currid = StringTable.GetString(25529) Then
                SkipNumberFormat = StringTable.GetString(2182)
                currid3 = StringTable.GetString(53136)
                curdec1 = ReadData(StringTable.GetString(53285))
                cursep1 = ReadData(StringTable.GetString(53298))
                cursym1 = ReadData(StringTable.GetString(53311))
                cursym2 = ReadData(StringTable.GetString(53324))
                currrate = ReadDataN2(StringTable.GetString(53337))
            ElseIf currid = StringTable.GetString(25521) Then
                SkipNumberFormat = StringTable.GetString(2182)
                currid4 = StringTable.GetString(53136)
                curdec1 = ReadData(StringTable.GetString(53350))
                cursep1 = ReadData(StringTable.GetString(53363))
                cursym1 = ReadData(StringTable.GetString(53376))
                cursym2 = ReadData(StringTable.GetString(53389))
                currrate = ReadDataN2(StringTable.GetString(53402))
            End If
        End If

        ChangeSetupDataReaderNode(StringTable.GetString(29184))
        galleryon = ReadData(StringTable.GetString(53415))
        bancolor = ReadData(StringTable.GetString(53434))
        bgtopsec = fixcolor(ReadData(StringTable.GetString(53451)))
        bgbotsec = fixcolor(ReadData(StringTable.GetString(53468)))
        bgbanner1 = fixcolor(ReadData(StringTable.GetString(53485)))
        bgbanner2 = fixcolor(ReadData(StringTable.GetString(53504)))
        bgbanner3 = fixcolor(ReadData(StringTable.GetString(53523)))
        bgbanner4 = fixcolor(ReadData(StringTable.GetString(53542)))
        bgbanner5 = fixcolor(ReadData(StringTable.GetString(53561)))
        bgpage = ReadData(StringTable.GetString(53580))
        pgbackimg = ReadData(StringTable.GetString(53593))
        pgbackrep = ReadData(StringTable.GetString(53612))
        pgbackpos = ReadData(StringTable.GetString(53631))
        popuptype = ReadData(StringTable.GetString(53650))
        bordbanner1 = fixcolor(ReadData(StringTable.GetString(53669)))
        bordbanner2 = fixcolor(ReadData(StringTable.GetString(53692)))
        bordbanner3 = fixcolor(ReadData(StringTable.GetString(53715)))
        bordbanner4 = fixcolor(ReadData(StringTable.GetString(53738)))
        bordbanner5 = fixcolor(ReadData(StringTable.GetString(53761)))
        bordsecbot = fixcolor(ReadData(StringTable.GetString(53784)))
        bordsectop = fixcolor(ReadData(StringTable.GetString(53805)))
        buttbgcolor = fixcolor(ReadData(StringTable.GetString(53826)))
        buttstyletype = ReadDataN(StringTable.GetString(53849))
        butttxcolor = fixcolor(ReadData(StringTable.GetString(53876)))
        cfconfig = ReadData(StringTable.GetString(53899))
        ficonfig = ReadData(StringTable.GetString(53916))
        bsconfig = ReadData(StringTable.GetString(53933))
        riconfig = ReadData(StringTable.GetString(53950))

        rcconfig = ReadData(StringTable.GetString(53967))
        fimgh = ReadDataN(StringTable.GetString(53984))
        fimgw = ReadDataN(StringTable.GetString(53995))
        cimgh = ReadDataN(StringTable.GetString(54006))
        cimgw = ReadDataN(StringTable.GetString(54017))
        csimgh = ReadDataN(StringTable.GetString(54028))
        CategorySmallImageWidth = ReadDataN(StringTable.GetString(54041))
        climgh = ReadDataN(StringTable.GetString(54054))
        CategoryLargeImageWidth = ReadDataN(StringTable.GetString(54067))
        imgwinh = ReadDataN(StringTable.GetString(54080))
        imgwinw = ReadDataN(StringTable.GetString(54095))
        If ReadData(StringTable.GetString(54110)) = "" Then
            colwidth1 = 20
            colwidth2 = 50
            colwidth3 = 10
            colwidth4 = 15
        Else
            colwidth1 = ReadDataN(StringTable.GetString(54110)) - 1
            colwidth2 = ReadDataN(StringTable.GetString(54129)) - 2
            colwidth3 = ReadDataN(StringTable.GetString(54148)) - 1
            colwidth4 = ReadDataN(StringTable.GetString(54167)) - 1
        End If
        ordwinh = ReadDataN(StringTable.GetString(54186))
        ordwinw = ReadDataN(StringTable.GetString(54201))
        alertwinh = ReadDataN(StringTable.GetString(54216))
        alertwinw = ReadDataN(StringTable.GetString(54235))
        limgh = ReadDataN(StringTable.GetString(54254))
        limgw = ReadDataN(StringTable.GetString(54265))
        gimgh = ReadDataN(StringTable.GetString(54276))
        gimgw = ReadDataN(StringTable.GetString(54287))
        If ReadData(StringTable.GetString(54298)) = "" Then
            galimgw = 50
            galimgh = 50
        Else
            galimgh = ReadDataN(StringTable.GetString(54313))
            galimgw = ReadDataN(StringTable.GetString(54298))
        End If
        iimgh = ReadDataN(StringTable.GetString(54328))
        iimgw = ReadDataN(StringTable.GetString(54339))
        fitemhp = ReadDataN(StringTable.GetString(54350))
        fitemop = ReadDataN(StringTable.GetString(54365))
        fitemhpcol = ReadDataN(StringTable.GetString(54380))
        fitemopcol = ReadDataN(StringTable.GetString(54401))
        bsitemhp = ReadDataN(StringTable.GetString(54422))
        bsitemop = ReadDataN(StringTable.GetString(54439))
        bsitemhpcol = ReadDataN(StringTable.GetString(54456))
        bsitemopcol = ReadDataN(StringTable.GetString(54479))
        ritemhp = ReadDataN(StringTable.GetString(54502))
        ritemop = ReadDataN(StringTable.GetString(54517))
        ritemhpcol = ReadDataN(StringTable.GetString(54532))
        ritemopcol = ReadDataN(StringTable.GetString(54553))
        rcitemhp = ReadDataN(StringTable.GetString(54574))
        rcitemop = ReadDataN(StringTable.GetString(54591))
        rcitemhpcol = ReadDataN(StringTable.GetString(54608))
        rcitemopcol = ReadDataN(StringTable.GetString(54631))
        fiximgen = ReadData(StringTable.GetString(54654))
        hidecimg = ReadData(StringTable.GetString(54671))
        HeaderBackColor = fixcolor(ReadData(StringTable.GetString(54688)))
        hdbordcolor = fixcolor(ReadData(StringTable.GetString(54707)))
        hdsecbord = fixcolor(ReadData(StringTable.GetString(54730)))
        hdseccolor = fixcolor(ReadData(StringTable.GetString(54749)))
        hdstyle = ReadData(StringTable.GetString(54770))
        hdstyletype = ReadDataN(StringTable.GetString(54785))
        hdtxcolor = fixcolor(ReadData(StringTable.GetString(54808)))
        hidebancorn = ReadDataN(StringTable.GetString(54827))
        secsround = ReadDataN(StringTable.GetString(54850))
        icolor1 = fixcolor(ReadData(StringTable.GetString(54869)))
        icolor10 = fixcolor(ReadData(StringTable.GetString(54884)))
        icolor2 = fixcolor(ReadData(StringTable.GetString(54901)))
        icolor3 = fixcolor(ReadData(StringTable.GetString(54916)))
        icolor4 = fixcolor(ReadData(StringTable.GetString(54931)))
        icolor5 = fixcolor(ReadData(StringTable.GetString(54946)))
        icolor6 = fixcolor(ReadData(StringTable.GetString(54961)))
        icolor7 = fixcolor(ReadData(StringTable.GetString(54976)))
        icolor8 = fixcolor(ReadData(StringTable.GetString(54991)))
        icolor9 = fixcolor(ReadData(StringTable.GetString(55006)))

        imenuen = ReadDataN(StringTable.GetString(55021))
        imenuwidth1 = ReadDataN(StringTable.GetString(55036))
        imenuwidth2 = ReadDataN(StringTable.GetString(55059))
        leftcolw = ReadDataN(StringTable.GetString(55082))
        pagewidth_html = ReadData(StringTable.GetString(29327))
        contentwidth_html = ReadData(StringTable.GetString(55099))
        If contentwidth_html = "" Then contentwidth_html = pagewidth_html
        middlecolw = ReadDataN(StringTable.GetString(55128))
        searchconfig = ReadDataN(StringTable.GetString(55149))
        mmbgcolor = fixcolor(ReadData(StringTable.GetString(55174)))
        mmstyle = ReadData(StringTable.GetString(55193))
        mmtabalign = ReadData(StringTable.GetString(55208))
        mmtxcolor = fixcolor(ReadData(StringTable.GetString(55229)))
        pdcolor1 = fixcolor(ReadData(StringTable.GetString(55248)))
        pdcolor2 = fixcolor(ReadData(StringTable.GetString(55265)))
        pdcolor3 = fixcolor(ReadData(StringTable.GetString(55282)))
        pdcolor4 = fixcolor(ReadData(StringTable.GetString(55299)))
        pdcolor5 = fixcolor(ReadData(StringTable.GetString(55316)))
        formbgcolor = fixcolor(ReadData(StringTable.GetString(55333)))
        leftbgcolor = fixcolor(ReadData(StringTable.GetString(55356)))
        midbgcolor = fixcolor(ReadData(StringTable.GetString(55379)))
        rightbgcolor = fixcolor(ReadData(StringTable.GetString(55400)))
        pdfont = ReadData(StringTable.GetString(55425))
        pg1 = ReadData(StringTable.GetString(55438))
        pg2 = ReadData(StringTable.GetString(55445))
        pg3 = ReadData(StringTable.GetString(55452))
        pg4 = ReadData(StringTable.GetString(55459))
        pg5 = ReadData(StringTable.GetString(55466))
        pg6 = ReadData(StringTable.GetString(55473))
        pg7 = ReadData(StringTable.GetString(55480))
        pg8 = ReadData(StringTable.GetString(55487))
        pg9 = ReadData(StringTable.GetString(55494))
        pg10 = ReadData(StringTable.GetString(55501))
        pg11 = ReadData(StringTable.GetString(55510))
        pg12 = ReadData(StringTable.GetString(55519))
        rightcolw = ReadDataN(StringTable.GetString(55528))
        sbancolor = fixcolor(ReadData(StringTable.GetString(55547)))
        spacercolh = ReadDataN(StringTable.GetString(55566))
        spacercolw = ReadDataN(StringTable.GetString(55587))
        spacercolw2 = ReadDataN(StringTable.GetString(55608))
        tlshowsub = ReadDataN(StringTable.GetString(55631))
        submaxcols = ReadDataN(StringTable.GetString(55650))
        subpagetype = ReadDataN(StringTable.GetString(55671))

        ChangeSetupDataReaderNode(StringTable.GetString(55694))
        pgbackimg = ReadData(StringTable.GetString(55725))
        pgbackrep = ReadData(StringTable.GetString(55746))
        pgbackpos = ReadData(StringTable.GetString(55767))
        ChangeSetupDataReaderNode(StringTable.GetString(55788))
        bordsectop = fixcolor(ReadData(StringTable.GetString(55825)))
        bordsecbot = fixcolor(ReadData(StringTable.GetString(55854)))
        bordbanner1 = fixcolor(ReadData(StringTable.GetString(55883)))
        bordbanner2 = fixcolor(ReadData(StringTable.GetString(55918)))
        bordbanner3 = fixcolor(ReadData(StringTable.GetString(55945)))
        bordbanner4 = fixcolor(ReadData(StringTable.GetString(55972)))
        bordbanner5 = fixcolor(ReadData(StringTable.GetString(56007)))
        hdbordcolor = fixcolor(ReadData(StringTable.GetString(56048)))
        hdsecbord = fixcolor(ReadData(StringTable.GetString(56087)))
        CloseData()

        ' note subpages must have at least one column
        If subpagetype = 0 Or subpagetype = 1 Then
            submaxcols = 1
        End If
        If subpagetype = 2 Then
            If submaxcols = 0 Then
                submaxcols = 1
            End If
        End If

        If checkNull(getWebConfigSetting(StringTable.GetString(1564))) <> "" Then
            pdurl = getWebConfigSetting(StringTable.GetString(1564))
        End If

        If checkNull(getWebConfigSetting(StringTable.GetString(1586))) <> "" Then
            urlen = getWebConfigSetting(StringTable.GetString(1586))
        End If

        If checkNull(getWebConfigSetting(StringTable.GetString(1551))) <> "" Then
            pdsslurl = getWebConfigSetting(StringTable.GetString(1551))
        End If

        If mobileon = StringTable.GetString(486) Then pdloadfromcache = StringTable.GetString(2182)

        If System.Web.HttpContext.Current.Request.IsSecureConnection.Equals(True) Then pdsecurepage = 1

        If urlen = StringTable.GetString(491) And pdsecurepage <> 1 Then
            If InStr(pagenamebefore, StringTable.GetString(1887)) > 0 Or InStr(pagenamebefore, StringTable.GetString(1906)) > 0 Or InStr(pagenamebefore, StringTable.GetString(1925)) > 0 Or InStr(pagenamebefore, StringTable.GetString(1940)) > 0 Or InStr(pagenamebefore, StringTable.GetString(1953)) > 0 Or InStr(pagenamebefore, StringTable.GetString(1972)) > 0 Or InStr(pagenamebefore, StringTable.GetString(1991)) > 0 Or InStr(pagenamebefore, StringTable.GetString(2010)) > 0 Or InStr(pagenamebefore, StringTable.GetString(2039)) > 0 Or InStr(pagenamebefore, StringTable.GetString(2058)) > 0 Or InStr(pagenamebefore, StringTable.GetString(2071)) > 0 Then
                pdsecurepage = 1
            End If
        End If


        If LCase(Trim(pdurl)) = StringTable.GetString(2110) Or pdurl = "" Then
            Dim appname As String
            Dim basename As String
            appname = System.Web.HttpContext.Current.Request.ApplicationPath
            basename = System.Web.HttpContext.Current.Request.ServerVariables(StringTable.GetString(20146))

            If System.Web.HttpContext.Current.Request.ServerVariables(StringTable.GetString(56138)) <> StringTable.GetString(56161) Then
                basename = System.Web.HttpContext.Current.Request.ServerVariables(StringTable.GetString(20146)) & StringTable.GetString(9685) & System.Web.HttpContext.Current.Request.ServerVariables(StringTable.GetString(56138))
            End If

            If appname = StringTable.GetString(2142) Then
                pdurl = StringTable.GetString(2110) & basename & StringTable.GetString(2142)
            Else
                pdurl = StringTable.GetString(2110) & basename & appname & StringTable.GetString(2142)
            End If
        End If

        getpdshopvpath()
        If mobileon = StringTable.GetString(486) Then
            If getrequest(StringTable.GetString(56166)) = StringTable.GetString(1408) Then
                saveCookie(StringTable.GetString(56166), StringTable.GetString(1408), 0)
                pdRedirect(pdurl & pdshopfolder)
            End If
            If getcookie(StringTable.GetString(56166)) = "" And Not thisismobilepage = 1 Then
                Dim gotomobile As Integer
                Dim pagetocheck As String = System.Web.HttpContext.Current.Request.ServerVariables(StringTable.GetString(56177)) & ""
                Dim mobilearr As Array
                Dim i As Integer

                If mobileinc = StringTable.GetString(486) Then
                    mobilearr = Split(LCase(mobileinc_string), StringTable.GetString(24834))
                    For i = 0 To UBound(mobilearr)
                        If InStr(LCase(pagetocheck), mobilearr(i)) > 0 Then gotomobile = 1
                    Next
                Else
                    Dim objReg As Regex
                    Dim objReg2 As Regex
                    objReg = New Regex(StringTable.GetString(56208), RegexOptions.IgnoreCase)
                    objReg2 = New Regex(StringTable.GetString(56714), RegexOptions.IgnoreCase)
                    If objReg.IsMatch(pagetocheck) Or objReg2.IsMatch(Left(pagetocheck, 4)) Then gotomobile = 1
                End If


                If mobileexc = StringTable.GetString(486) Then
                    mobilearr = Split(LCase(mobileexc_string), StringTable.GetString(24834))
                    For i = 0 To UBound(mobilearr)
                        If InStr(LCase(pagetocheck), mobilearr(i)) > 0 Then gotomobile = 0
                    Next
                End If
                If gotomobile = 1 Then pdRedirect(pdurl & pdmobilefolder)
            End If
            If thisismobilepage = 1 Then
                pdshopfolder = pdmobilefolder
                urlrewriteon = ""
            End If
        Else
            If thisismobilepage = 1 Then pdRedirect(pdurl & pdshopfolder)
        End If

        If urlen = StringTable.GetString(2096) Or urlen = "" Then
            _baseUrl = pdurl & pdshopfolder
            _secureBaseUrl = pdurl & pdshopfolder
            pdimagesurl = pdurl & pdimagesfolder
            pdimgurl = pdurl & pdshopfolder & StringTable.GetString(2101)
            shopurlsame = StringTable.GetString(491)
        Else
            _baseUrl = pdurl & pdshopfolder
            _secureBaseUrl = pdsslurl & pdshopfolder
            If pdsecurepage = 1 Then
                pdimagesurl = pdsslurl & pdimagesfolder
                pdimgurl = pdsslurl & pdshopfolder & StringTable.GetString(2101)
            Else
                pdimagesurl = pdurl & pdimagesfolder
                pdimgurl = pdurl & pdshopfolder & StringTable.GetString(2101)
            End If
            'If the shop url and shop ssl url is the same, remove 'HTTP or HTTPS from string to compare
            Dim url1a As String = Replace(_baseUrl, StringTable.GetString(2110), "")
            Dim url2a As String = Replace(_secureBaseUrl, StringTable.GetString(2125), "")
            url2a = Replace(url2a, StringTable.GetString(2110), "")
            If url1a = url2a Then
                shopurlsame = StringTable.GetString(491)
            End If
            ' need to also remove domain name and subfolder from images url if shopurl and shopurl is the same.
            If shopurlsame = StringTable.GetString(491) Then
                Dim baseurl As String = Left(url1a, InStr(url1a, StringTable.GetString(2142)) - 1)
                pdimagesurl = Replace(pdimagesurl, StringTable.GetString(2125) & baseurl, "")
                pdimagesurl = Replace(pdimagesurl, StringTable.GetString(2110) & baseurl, "")
                pdimgurl = Replace(pdimgurl, StringTable.GetString(2125) & baseurl, "")
                pdimgurl = Replace(pdimgurl, StringTable.GetString(2110) & baseurl, "")
            End If
        End If

        url = pdurl
        shopurl = _baseUrl
        shopsslurl = _secureBaseUrl
        imagesurl = pdimagesurl
        setpdshopedition()

        If ficonfig = "" Then ficonfig = StringTable.GetString(59974)
        If buttstyletype = 0 Then buttstyletype = 1
        If InStr(pagewidth_html, StringTable.GetString(24840)) = 0 And InStr(pagewidth_html, StringTable.GetString(60021)) = 0 Then pagewidth_html = pagewidth_html & StringTable.GetString(60021)
        If InStr(contentwidth_html, StringTable.GetString(24840)) = 0 And InStr(contentwidth_html, StringTable.GetString(60021)) = 0 Then contentwidth_html = contentwidth_html & StringTable.GetString(60021)

        If LoadTemplateCss = 1 Then
            GetTemplateCss()
        Else

            slogan_html = makeurlsrelative(slogan_html)
            banner1_html = makeurlsrelative(banner1_html)
            banner2_html = makeurlsrelative(banner2_html)
            banner3_html = makeurlsrelative(banner3_html)
            banner4_html = makeurlsrelative(banner4_html)
            htmlud1 = makeurlsrelative(htmlud1)
            htmlud2 = makeurlsrelative(htmlud2)
            htmlud3 = makeurlsrelative(htmlud3)
            htmlud4 = makeurlsrelative(htmlud4)
            htmlud5 = makeurlsrelative(htmlud5)
            htmlud6 = makeurlsrelative(htmlud6)
            htmlud7 = makeurlsrelative(htmlud7)
            htmlud8 = makeurlsrelative(htmlud8)
            htmlud9 = makeurlsrelative(htmlud9)
            htmlud10 = makeurlsrelative(htmlud10)
            mobbanner1_html = makeurlsrelative(mobbanner1_html)
            mobbanner2_html = makeurlsrelative(mobbanner2_html)

            If thisismobilepage = 1 Then
                templatefile_html = makeurlsrelative(LoadTemplateFile(StringTable.GetString(60026)))
            Else
                If Len(templatefile) > 0 Then
                    templatefile_html = makeurlsrelative(LoadTemplateFile(templatefile))
                Else
                    templatefile_html = makeurlsrelative(LoadTemplateFile(StringTable.GetString(60063)))
                End If
                template_sub1_html = makeurlsrelative(LoadTemplateFile(StringTable.GetString(60088)))
                template_sub2_html = makeurlsrelative(LoadTemplateFile(StringTable.GetString(60123)))
                template_sub3_html = makeurlsrelative(LoadTemplateFile(StringTable.GetString(60158)))
                template_sub4_html = makeurlsrelative(LoadTemplateFile(StringTable.GetString(60193)))
                template_sub5_html = makeurlsrelative(LoadTemplateFile(StringTable.GetString(60228)))
            End If

            checkoutbuttons_html = ""
            If mobileon = StringTable.GetString(7261) And hidemobilelinks <> StringTable.GetString(486) Then
                checkoutbuttons_html += getButton(StringTable.GetString(60263), "", _baseUrl & StringTable.GetString(60278), "")
                checkoutbuttons_html += getButton(StringTable.GetString(60305), "", _baseUrl & StringTable.GetString(60320), "")
            End If
            If getcookie(StringTable.GetString(60343)) = "" Then
                checkoutbuttons_html += getButton(StringTable.GetString(60352), "", _secureBaseUrl & StringTable.GetString(9225), "")
                checkoutbuttons_html += getButton(StringTable.GetString(60365), "", _secureBaseUrl & StringTable.GetString(60378), "")
            Else
                checkoutbuttons_html += getButton(StringTable.GetString(60411), "", _secureBaseUrl & StringTable.GetString(60424), "")
                checkoutbuttons_html += getButton(StringTable.GetString(60365), "", _secureBaseUrl & StringTable.GetString(60378), "")
            End If
            checkoutbuttons_html += getButton(StringTable.GetString(60473), "", _secureBaseUrl & StringTable.GetString(60486), "")
            If wishen = 1 Then
                checkoutbuttons_html += getButton(StringTable.GetString(60513), "", _baseUrl & StringTable.GetString(60528), "")
            End If

            If multicurren = "" Then
                currency_html = ""
            ElseIf multicurren = StringTable.GetString(486) Then
                currency_html = StringTable.GetString(60579)
                currency_html += getsystext(StringTable.GetString(60717)) & StringTable.GetString(20036)
                currency_html += StringTable.GetString(60730)
                currency_html += StringTable.GetString(60845) & currid0 & StringTable.GetString(22151) & curr0a & StringTable.GetString(60876)
                If curr1 = StringTable.GetString(486) Then
                    currency_html += StringTable.GetString(60895) & currid1 & StringTable.GetString(22151) & curr1a & StringTable.GetString(60876)
                End If
                If curr2 = StringTable.GetString(486) Then
                    currency_html += StringTable.GetString(60926) & currid2 & StringTable.GetString(22151) & curr2a & StringTable.GetString(60876)
                End If
                If curr3 = StringTable.GetString(486) Then
                    currency_html += StringTable.GetString(60957) & currid3 & StringTable.GetString(22151) & curr3a & StringTable.GetString(60876)
                End If
                If curr4 = StringTable.GetString(486) Then
                    currency_html += StringTable.GetString(60988) & currid4 & StringTable.GetString(22151) & curr4a & StringTable.GetString(60876)
                End If
                currency_html += StringTable.GetString(61019)
                currency_html += StringTable.GetString(61038)
            Else
                currency_html = ""
            End If

            'search form html
            If searchconfig <> 3 Then

                searchform_html = StringTable.GetString(61053)
                searchform_html += StringTable.GetString(61104) & pdshopvpath & StringTable.GetString(61159)
                If searchconfig = 1 Then
                    searchform_html += StringTable.GetString(61254) & getsystext(StringTable.GetString(61438)) & StringTable.GetString(61447)
                    searchform_html += StringTable.GetString(61587)
                Else
                    If thisismobilepage = 1 Then
                        searchform_html += StringTable.GetString(61706)
                    Else
                        searchform_html += StringTable.GetString(61815)
                        searchform_html += StringTable.GetString(61902) & getsystext(StringTable.GetString(61438)) & StringTable.GetString(60876)
                        searchform_html += StringTable.GetString(61953) & getsystext(StringTable.GetString(62000)) & StringTable.GetString(60876)
                        searchform_html += StringTable.GetString(62011) & getsystext(StringTable.GetString(62054)) & StringTable.GetString(60876)
                        searchform_html += StringTable.GetString(62065) & getsystext(StringTable.GetString(62118)) & StringTable.GetString(60876)
                        If InStr(cfconfig, StringTable.GetString(26062)) > 0 Then
                            searchform_html += StringTable.GetString(62131) & getsystext(StringTable.GetString(62180)) & StringTable.GetString(60876)
                        End If
                        If InStr(cfconfig, StringTable.GetString(29373)) > 0 Then
                            searchform_html += StringTable.GetString(62193) & getsystext(StringTable.GetString(62242)) & StringTable.GetString(60876)
                        End If
                        If InStr(cfconfig, StringTable.GetString(21642)) > 0 Then
                            searchform_html += StringTable.GetString(62255) & getsystext(StringTable.GetString(62304)) & StringTable.GetString(60876)
                        End If
                        searchform_html += StringTable.GetString(61019)
                    End If
                    searchform_html += StringTable.GetString(62317)
                    searchform_html = searchform_html & "" & getButton(StringTable.GetString(62428), "", "", StringTable.GetString(62441)) & ""
                End If
                searchform_html += StringTable.GetString(61038)
                searchform_html += StringTable.GetString(5944)
            End If

            If googletranson = StringTable.GetString(486) Then
                googletranslator_html = StringTable.GetString(62462)
                googletranslator_html += StringTable.GetString(62561)
                googletranslator_html += StringTable.GetString(62640)
                googletranslator_html += StringTable.GetString(62723) & googletranslang & StringTable.GetString(24349)
                googletranslator_html += StringTable.GetString(62762)
                googletranslator_html += StringTable.GetString(62829)
                googletranslator_html += StringTable.GetString(62832)
            Else
                googletranslator_html = StringTable.GetString(51344)
            End If

            If facepageon = StringTable.GetString(486) Then
                facebook_html = StringTable.GetString(63050) & facepageurl & StringTable.GetString(63101) & facetwitimg & StringTable.GetString(63130) & pdimgurl & StringTable.GetString(63163)
            Else
                facebook_html = StringTable.GetString(51344)
            End If
            If twitpageon = StringTable.GetString(486) Then
                twitter_html = StringTable.GetString(63050) & twitpageurl & StringTable.GetString(63101) & facetwitimg & StringTable.GetString(63130) & pdimgurl & StringTable.GetString(63200)
            Else
                twitter_html = StringTable.GetString(51344)
            End If
            If pinterestfollowon = StringTable.GetString(486) Then
                pinterest_html = StringTable.GetString(63235) & pinteresturl & StringTable.GetString(6448) & dohtmlencode(pinteresttext) & StringTable.GetString(63308)
            Else
                pinterest_html = StringTable.GetString(51344)
            End If
            If googlepluson = StringTable.GetString(486) Then
                googleplus_html = StringTable.GetString(63317) & _baseUrl & StringTable.GetString(63422)
            Else
                googleplus_html = StringTable.GetString(51344)
            End If
            If minicarten = StringTable.GetString(486) And IsNumeric(getcookie(StringTable.GetString(63439))) And IsNumeric(getcookie(StringTable.GetString(63446))) Then
                minicart_html = geterrtext(StringTable.GetString(63453))
                minicart_html = Replace(minicart_html, StringTable.GetString(63464), StringTable.GetString(63479) & _secureBaseUrl & StringTable.GetString(63498) & getcookie(StringTable.GetString(63439)) & StringTable.GetString(63308))
                minicart_html = Replace(minicart_html, StringTable.GetString(63529), StringTable.GetString(63479) & _secureBaseUrl & StringTable.GetString(63498) & showcurr(getcookie(StringTable.GetString(63446))) & StringTable.GetString(63308))
            Else
                minicart_html = StringTable.GetString(51344)
            End If
            If minicarten = StringTable.GetString(486) And demomode = StringTable.GetString(491) Then
                minicart_html = geterrtext(StringTable.GetString(63453))
                If IsNumeric(getcookie(StringTable.GetString(63439))) And IsNumeric(getcookie(StringTable.GetString(63446))) Then
                    minicart_html = Replace(minicart_html, StringTable.GetString(63464), StringTable.GetString(63479) & _secureBaseUrl & StringTable.GetString(63498) & getcookie(StringTable.GetString(63439)) & StringTable.GetString(63308))
                    minicart_html = Replace(minicart_html, StringTable.GetString(63529), StringTable.GetString(63479) & _secureBaseUrl & StringTable.GetString(63498) & showcurr(getcookie(StringTable.GetString(63446))) & StringTable.GetString(63308))
                Else
                    minicart_html = Replace(minicart_html, StringTable.GetString(63464), StringTable.GetString(63479) & _secureBaseUrl & StringTable.GetString(63548))
                    minicart_html = Replace(minicart_html, StringTable.GetString(63529), StringTable.GetString(63479) & _secureBaseUrl & StringTable.GetString(63498) & showcurr(0) & StringTable.GetString(63308))
                End If
            End If
            If galleryon = StringTable.GetString(486) And Not thisismobilepage = 1 And (InStr(LCase(pagenamebefore), StringTable.GetString(9267)) > 0 Or InStr(LCase(pagenamebefore), StringTable.GetString(63589)) > 0) Then
                highslidejs_html = StringTable.GetString(63620) & pdshopvpath & StringTable.GetString(63693)
                highslidejs_html += StringTable.GetString(63744) & pdshopvpath & StringTable.GetString(63835)
                highslidejs_html += StringTable.GetString(63874)
                highslidejs_html += StringTable.GetString(63941) & pdshopvpath & StringTable.GetString(63978)
                highslidejs_html += StringTable.GetString(64015)
                highslidejs_html += MasterFunctions.highgalcode & StringTable.GetString(6131)
                highslidejs_html += StringTable.GetString(64066)
                highslidejs_html += StringTable.GetString(64111)
                highslidejs_html += StringTable.GetString(64198)
                highslidejs_html += StringTable.GetString(64269)
                highslidejs_html += StringTable.GetString(64314)
                highslidejs_html += StringTable.GetString(64369)
                highslidejs_html += StringTable.GetString(64408) & imgwinw & StringTable.GetString(64431)
                highslidejs_html += StringTable.GetString(64438) & imgwinh & StringTable.GetString(64431)
                highslidejs_html += StringTable.GetString(64463)
                highslidejs_html += StringTable.GetString(64502)
                highslidejs_html += StringTable.GetString(64537)
                highslidejs_html += StringTable.GetString(64570)
                highslidejs_html += StringTable.GetString(64611)
                highslidejs_html += StringTable.GetString(64660)
                highslidejs_html += StringTable.GetString(64699)
                highslidejs_html += StringTable.GetString(64726)
                highslidejs_html += StringTable.GetString(64787)
                highslidejs_html += StringTable.GetString(64832)
                highslidejs_html += StringTable.GetString(64839)
                highslidejs_html += StringTable.GetString(64850)
            End If

            quickaddform_html = quickaddform()

            Dim fixedconfig As String
            fixedconfig = ""
            If InStr(templatefile_html, StringTable.GetString(64873)) = 0 And googletranson = StringTable.GetString(486) Then
                fixedconfig += StringTable.GetString(64914)
            End If
            If InStr(templatefile_html, StringTable.GetString(65007)) = 0 And twitpageon = StringTable.GetString(486) Then
                fixedconfig += StringTable.GetString(65030)
            End If
            If InStr(templatefile_html, StringTable.GetString(65117)) = 0 And facepageon = StringTable.GetString(486) Then
                fixedconfig += StringTable.GetString(65142)
            End If
            If InStr(templatefile_html, StringTable.GetString(65233)) = 0 And pinterestfollowon = StringTable.GetString(486) Then
                fixedconfig += StringTable.GetString(65260)
            End If
            If InStr(templatefile_html, StringTable.GetString(65355)) = 0 And googlepluson = StringTable.GetString(486) Then
                fixedconfig += StringTable.GetString(65384)
            End If
            If InStr(templatefile_html, StringTable.GetString(65483)) = 0 And multicurren = StringTable.GetString(486) Then
                fixedconfig += StringTable.GetString(65508)
            End If
            If InStr(templatefile_html, StringTable.GetString(65597)) = 0 Then
                fixedconfig += StringTable.GetString(65622)
            End If
            If fixedconfig <> "" Then
                banner2_html = StringTable.GetString(65703) & fixedconfig & StringTable.GetString(65750) & banner2_html & StringTable.GetString(5944)
            End If

            If thisismobilepage = 1 Then
                moblinks_html = ""
                moblinks_html += getButton(StringTable.GetString(65853), "", _baseUrl & StringTable.GetString(65868), "")
                moblinks_html += getButton(StringTable.GetString(60473), "", _secureBaseUrl & StringTable.GetString(60486), "")
                moblinks_html += getButton(StringTable.GetString(60365), "", _secureBaseUrl & StringTable.GetString(60378), "")
                If mobbanner1_html = "" Then mobbanner1_html = pagetitle & StringTable.GetString(65893)
                If mobilefs = StringTable.GetString(486) Then
                    mobbanner2_html = mobbanner2_html & StringTable.GetString(65912) & getButton(StringTable.GetString(65985), "", _baseUrl & StringTable.GetString(66000), "") & StringTable.GetString(5944)
                End If
            End If

            If googleanon = StringTable.GetString(486) And googleanprof <> "" Then
                googleanalytics_html = getgoogleanalyticshtml()
            End If

            If pinterestfollowon = StringTable.GetString(486) Or pinterestpinon = StringTable.GetString(486) Then
                pinterestjs_html = StringTable.GetString(66017)
            End If
            If googlepluson = StringTable.GetString(486) Then
                googleplusjs_html = StringTable.GetString(66193)
                googleplusjs_html += StringTable.GetString(66256)
                googleplusjs_html += StringTable.GetString(66283)
                googleplusjs_html += StringTable.GetString(66461)
                googleplusjs_html += StringTable.GetString(66560)
                googleplusjs_html += StringTable.GetString(66732)
                googleplusjs_html += StringTable.GetString(66747)
            End If

            If imenuen = 1 And Not thisismobilepage = 1 Then
                imenu_html = getimenuhtml()
                If InStr(templatefile_html, StringTable.GetString(66766)) = 0 Then
                    imenucss_html = getimenustyle()
                Else
                    imenucss_html = ""
                End If
                imenujs_html = ""
            ElseIf imenuen = 2 And Not thisismobilepage = 1 Then
                imenu_html = GetMenuHtml()
                imenucss_html = ""
            Else
                imenu_html = StringTable.GetString(51344)
                imenucss_html = ""
                imenujs_html = ""
            End If


            If fiximgen = StringTable.GetString(486) Then
                'add listimgwidth global variable
                If limgw > 0 Then listimgwidth = StringTable.GetString(66785) & limgw & StringTable.GetString(24837)
                If limgh > 0 Then listimgheight = StringTable.GetString(66802) & limgh & StringTable.GetString(24837)
                'add gridimg global variable
                If gimgw > 0 Then gridimgwidth = StringTable.GetString(66785) & gimgw & StringTable.GetString(24837)
                If gimgh > 0 Then gridimgheight = StringTable.GetString(66802) & gimgh & StringTable.GetString(24837)
                'add galimgw and galimgh variables
                If galimgw > 0 Then galimgwidth = StringTable.GetString(66785) & galimgw & StringTable.GetString(24837)
                If galimgh > 0 Then galimgheight = StringTable.GetString(66802) & galimgh & StringTable.GetString(24837)
                If fimgw > 0 Then feaimgwidth = StringTable.GetString(66785) & fimgw & StringTable.GetString(24837)
                If fimgh > 0 Then feaimgheight = StringTable.GetString(66802) & fimgh & StringTable.GetString(24837)
                If cimgw > 0 Then cimgwidth = StringTable.GetString(66785) & cimgw & StringTable.GetString(24837)
                If cimgh > 0 Then cimgheight = StringTable.GetString(66802) & cimgh & StringTable.GetString(24837)
            End If
            getmenulinks()

            custommenu_html = getpdHeading(StringTable.GetString(66821), "", custommenu_html, 2)
            If shopcrumbs = StringTable.GetString(486) Then
                Dim returnurl As String
                Dim requestvar As String
                returnurl = System.Web.HttpContext.Current.Request.ServerVariables(StringTable.GetString(66836)) & ""
                requestvar = System.Web.HttpContext.Current.Request.ServerVariables(StringTable.GetString(66855)) & ""
                If requestvar <> "" Then requestvar = StringTable.GetString(66880) & requestvar
                If InStr(LCase(pagenamebefore), StringTable.GetString(66883)) > 0 Then saveCookie(StringTable.GetString(66910), returnurl & requestvar, 0)
                If InStr(LCase(pagenamebefore), StringTable.GetString(60320)) > 0 Then saveCookie(StringTable.GetString(66910), returnurl & requestvar, 0)
                If InStr(LCase(pagenamebefore), StringTable.GetString(66919)) > 0 Then saveCookie(StringTable.GetString(66910), returnurl & requestvar, 0)
                If InStr(LCase(pagenamebefore), StringTable.GetString(65868)) > 0 Then saveCookie(StringTable.GetString(66910), returnurl, 0)
                If InStr(LCase(pagenamebefore), StringTable.GetString(60278)) > 0 Then saveCookie(StringTable.GetString(66910), returnurl, 0)
                If InStr(LCase(pagenamebefore), StringTable.GetString(66946)) > 0 And IsNumeric(getrequest(StringTable.GetString(66969))) Then
                    saveCookie(StringTable.GetString(66910), returnurl & requestvar, 0)
                End If

            End If

        End If
    End Sub

End Class
End Namespace
