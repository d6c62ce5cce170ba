' Declares the instance fields that one part of a partial class, derived from System.Web.UI.Page,
' keeps for its page. There are no methods here; the other parts of the same class read and write
' these fields, so those parts share this state. ASP.NET creates a new page object for each
' request, so every value lives only as long as that one page instance. Fields declared with New
' start as empty ArrayLists when the object is built. Every other reference field starts as
' Nothing, numeric fields start at zero, and the Boolean starts False.
Imports System
Imports System.Collections
Imports System.Text
Imports System.Data
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Xml

Namespace VelriTro
Partial Public Class AlbeToFunctions
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' MasterFunctions is declared but not created, so it holds Nothing until something assigns it.
    ''' Any call made through it before then throws a NullReferenceException.
    ''' </summary>
    Public MasterFunctions As WELMENIX.PDMasterFunctions
    ''' <summary>
    ''' A Dim at class level is Private in VB, so this field and the others declared with Dim can be
    ''' reached only from code inside this class, across all of its partial parts. Outside code
    ''' can't see them.
    ''' </summary>
    Dim FirstLimitCount As Integer
    Dim FirstLimitMax As Integer
    Dim IntSlotThree As Integer
    ''' <summary>
    ''' CategoryId starts at 0 until it is assigned. Code that reads it has no way to tell that
    ''' default from a real id of zero.
    ''' </summary>
    Dim CategoryId As Integer
    Dim IntSlotFive As Integer
    Dim IntSlotSix As Integer
    ''' <summary>
    ''' TextSlotZero starts as Nothing, not an empty string. VB's = operator treats Nothing as equal
    ''' to "", but calling an instance member such as .Length on it throws.
    ''' </summary>
    Dim TextSlotZero As String
#Region "Class Variables"
    ''' <summary>
    ''' The fields in this region are Public fields, not properties, so any code holding the page
    ''' reference can overwrite them with no check on the new value.
    ''' </summary>
    Public pdadminfolder As String
    Public pdimportfolder As String
    Public pdexportfolder As String
    Public pdshopfolder As String
    Public pdmobilefolder As String
    Public pdimagesfolder As String
    Public pddownloadsfolder As String
    Public url As String
    Public shopurl As String
    Public imagesurl As String
    Public sslurl As String
    Public shopsslurl As String
    Public urlen As String
    Public shopurlsame As String
    ''' <summary>
    ''' urlfix is an Integer placed among string fields, and it defaults to 0 until set.
    ''' </summary>
    Public urlfix As Integer
    Public pdvpath As String
    Public pdshopvpath As String
    Public pdurl As String
    Public pdsslurl As String
    Public pdimgurl As String
    Public pdimagesurl As String
    ''' <summary>
    ''' _baseUrl and _secureBaseUrl are private. This sets them apart from the public URL strings
    ''' around them, which outside code can change directly.
    ''' </summary>
    Dim _baseUrl As String
    Dim _secureBaseUrl As String
    ''' <summary>
    ''' TextSlotThree through TextSlotEight are private strings that start as Nothing.
    ''' </summary>
    Dim TextSlotThree As String
    Dim TextSlotFour As String
    Dim TextSlotFive As String
    Dim TextSlotSix As String
    Dim TextSlotSeven As String
    Dim TextSlotEight As String
    Public adminlogohtml As String
    Public adminpoweredbyhtml As String
    Public shoppoweredbyhtml As String
    Public shoppoweredbyhtml2 As String
    Public shoppoweredbyhtml3 As String
    Public pdshoplogohtml As String
    Public pdadminlogohtml As String
    Public pdshoplogohtml2 As String
    Public pdvername As String
    Public pddevbrand As String
    Public admindevmode As String
    Public XmlDebugSetting As String
    Public demomode As String
    Public shopdemomode As String
    Public pderror As String
    Public pdrecrypttool As String
    ''' <summary>
    ''' One command field exists per data provider: ODBC, OLE DB and the SQL Server client. No field
    ''' creates its command, so each stays Nothing until assigned. SqlCommand is written with its
    ''' full name because System.Data.SqlClient is not imported.
    ''' </summary>
    Public rscom As OdbcCommand
    Public rscom2 As OleDbCommand
    Public rscom3 As System.Data.SqlClient.SqlCommand
    Public DbCryptXml As String
    ''' <summary>
    ''' rsfields and rsvalues are created empty with the object, so code can call Add on them
    ''' without a null check. They are instance fields, so their items stay between calls on the
    ''' same page unless something clears them.
    ''' </summary>
    Public rsfields As New ArrayList
    Public rsvalues As New ArrayList
    ''' <summary>
    ''' AddDatafields, AddDatavalues and AddDatatypes are also created empty at construction. They
    ''' keep their items across calls within one page instance.
    ''' </summary>
    Public AddDatafields As New ArrayList
    Public AddDatavalues As New ArrayList
    Public AddDatatypes As New ArrayList
    ''' <summary>
    ''' ReadDataItem is typed Object, so it can hold any value. A value type stored in it is boxed,
    ''' and reading it back as a specific type needs a conversion.
    ''' </summary>
    Public ReadDataItem As Object
    ''' <summary>
    ''' sql, rstable, AddDatatable and rswhere are plain strings that start as Nothing. Code that
    ''' joins them into text should allow for that starting state.
    ''' </summary>
    Public sql As String
    Public rstable As String
    Public AddDatatable As String
    Public rswhere As String
    ''' <summary>
    ''' menunamearr and menuurlarr exist from construction as empty lists.
    ''' </summary>
    Public menunamearr As New ArrayList
    Public menuurlarr As New ArrayList
    ''' <summary>
    ''' The pdm_ integers default to 0. Code that divides by one of them before it is set would
    ''' raise a DivideByZeroException.
    ''' </summary>
    Public pdm_menucols As Integer
    Public pdm_menucolwidth As Integer
    Public pdm_menutableft As Integer
    Public pdm_tabdatawidth As Integer
    ''' <summary>
    ''' These ArrayLists are all created empty at construction. ArrayList stores its items as
    ''' Object, so each item read back needs a cast or conversion to its real type.
    ''' </summary>
    Public xmlcarrier As New ArrayList
    Public xmlcharge As New ArrayList
    Public xmlservice As New ArrayList
    Public xmlservicename As New ArrayList
    Public xmldays As New ArrayList
    Public xmltime As New ArrayList
    Public xmltrans As New ArrayList
    Public xmloptions As New ArrayList
    Public servicearr As New ArrayList
    ''' <summary>
    ''' upserror, uspserror, intererror and fedexerror start as Nothing, not as empty strings.
    ''' </summary>
    Public upserror As String
    Public uspserror As String
    Public intererror As String
    Public fedexerror As String
    ''' <summary>
    ''' carrrecid and carrname are typed as System.Array and are not created here. They stay Nothing
    ''' until assigned, and once created their length is fixed.
    ''' </summary>
    Public carrrecid As System.Array
    Public carrname As System.Array
    Public tcen As Integer
    Public tcaven As Integer
    Public tccap As Integer
    ''' <summary>
    ''' xmlid through xmltax are created empty with the object. As with the other ArrayLists, their
    ''' items are read back as Object.
    ''' </summary>
    Public xmlid As New ArrayList
    Public xmlitemno As New ArrayList
    Public ItemQuantities As New ArrayList
    Public xmlprice As New ArrayList
    Public xmltaxable As New ArrayList
    Public xmltaxcode As New ArrayList
    Public xmltax As New ArrayList
    ''' <summary>
    ''' dtcat, dscat and dccat hold no DataTable, DataSet or DataColumn until one is assigned.
    ''' </summary>
    Public dtcat As DataTable
    Public dscat As DataSet
    Public dccat As DataColumn
    Public crypttype As String
    Public passtype As String
    Public shopmaster As String
    Public checkoutbuttons_html As String
    Public demoimageno As Integer
    Public keywords As String
    Public pagetitle As String
    Public sitedesc As String
    Public slogan_html As String
    Public storename As String
    Public templatefile_html As String
    Public template_sub1_html As String
    Public template_sub2_html As String
    Public template_sub3_html As String
    Public template_sub4_html As String
    Public template_sub5_html As String
    Public templatefile As String
    Public tempcolumdata_html As String
    Public menutabs_html As String
    Public menulinks_html As String
    Public searchform_html As String
    Public custommenu_html As String
    Public title_html As String
    Public sitedesc_html As String
    Public keywords_html As String
    Public pagewidth_html As String
    Public googletranslator_html As String
    Public imenu_html As String
    Public imenucss_html As String
    Public imenujs_html As String
    Public twitter_html As String
    Public facebook_html As String
    Public pinterest_html As String
    Public pinterestjs_html As String
    Public googleplus_html As String
    Public googleplusjs_html As String
    Public currency_html As String
    Public minicart_html As String
    Public templateleft_html As String
    Public templateright_html As String
    Public leftcolumnwidth_html As String
    Public middlecolumnwidth_html As String
    Public rightcolumnwidth_html As String
    Public spacercolumnwidth_html As String
    Public spacercolumnwidth2_html As String
    Public leftcolumndata_html As String
    Public middlecolumndata_html As String
    Public rightcolumndata_html As String
    Public mischead_html As String
    Public miscbody_html As String
    Public quickaddform_html As String
    Public highslidejs_html As String
    Public googleanalytics_html As String
    Public alert_html As String
    Public jsredirect_html As String
    Public contentwidth_html As String
    Public htmlud1 As String
    Public htmlud2 As String
    Public htmlud3 As String
    Public htmlud4 As String
    Public htmlud5 As String
    Public htmlud6 As String
    Public htmlud7 As String
    Public htmlud8 As String
    Public htmlud9 As String
    Public htmlud10 As String
    Public banner1_html As String
    Public banner2_html As String
    Public banner3_html As String
    Public banner4_html As String
    Public mobbanner1_html As String
    Public mobbanner2_html As String
    Public moblinks_html As String
    ''' <summary>
    ''' thisismobilepage is an Integer rather than a Boolean, and it starts at 0.
    ''' </summary>
    Public thisismobilepage As Integer
    Public forcebuttaslink As Integer
    ''' <summary>
    ''' orderminimum is a Double and defaults to 0.0. A comparison made against it before it is
    ''' assigned therefore tests against zero.
    ''' </summary>
    Public orderminimum As Double
    ''' <summary>
    ''' CssBuilder is declared without New, so it is Nothing. A StringBuilder must be assigned to it
    ''' before Append is called, or the call throws.
    ''' </summary>
    Public CssBuilder As StringBuilder
    Public LoadTemplateCss As Integer
    Public TemplateCss As String
    ''' <summary>
    ''' cssname, cssdata and cssdata2 are created empty at construction, unlike CssBuilder just
    ''' above.
    ''' </summary>
    Public cssname As New ArrayList
    Public cssdata As New ArrayList
    Public cssdata2 As New ArrayList
    Public pg1 As String
    Public pg2 As String
    Public pg3 As String
    Public pg4 As String
    Public pg5 As String
    Public pg6 As String
    Public pg7 As String
    Public pg8 As String
    Public pg9 As String
    Public pg10 As String
    Public pg11 As String
    Public pg12 As String
    Public pdfont As String
    Public bgpage As String
    Public mmtabalign As String
    Public hdstyle As String
    ''' <summary>
    ''' colwidth1 through colwidth4 are Integers that default to 0.
    ''' </summary>
    Public colwidth1 As Integer
    Public colwidth2 As Integer
    Public colwidth3 As Integer
    Public colwidth4 As Integer
    Public cfconfig As String
    Public ficonfig As String
    Public bsconfig As String
    Public riconfig As String
    Public rcconfig As String
    Public currentpgconfig As String
    Public pgbackimg As String
    Public pgbackpos As String
    Public pgbackrep As String
    ''' <summary>
    ''' The item layout counters, from fitemhp down to rcitemopcol, are all Integers that start at
    ''' 0.
    ''' </summary>
    Public fitemhp As Integer
    Public fitemop As Integer
    Public fitemhpcol As Integer
    Public fitemopcol As Integer
    Public bsitemhp As Integer
    Public bsitemop As Integer
    Public bsitemhpcol As Integer
    Public bsitemopcol As Integer
    Public ritemhp As Integer
    Public ritemop As Integer
    Public ritemhpcol As Integer
    Public ritemopcol As Integer
    Public rcitemhp As Integer
    Public rcitemop As Integer
    Public rcitemhpcol As Integer
    Public rcitemopcol As Integer
    Public bancolor As String
    Public butttxcolor As String
    Public buttbgcolor As String
    Public sbancolor As String
    Public leftbgcolor As String
    Public midbgcolor As String
    Public rightbgcolor As String
    Public mmtxcolor As String
    Public formbgcolor As String
    Public mmbgcolor As String
    Public hdtxcolor As String
    Public HeaderBackColor As String
    Public hdbordcolor As String
    Public hdseccolor As String
    Public hdsecbord As String
    Public pdcolor1 As String
    Public pdcolor2 As String
    Public pdcolor3 As String
    Public pdcolor4 As String
    Public pdcolor5 As String
    Public icolor1 As String
    Public icolor2 As String
    Public icolor3 As String
    Public icolor4 As String
    Public icolor5 As String
    Public icolor6 As String
    Public icolor7 As String
    Public icolor8 As String
    Public icolor9 As String
    Public icolor10 As String
    Public bgtopsec As String
    Public bgbotsec As String
    Public bgbanner1 As String
    Public bgbanner2 As String
    Public bgbanner3 As String
    Public bgbanner4 As String
    Public bgbanner5 As String
    Public bordbanner1 As String
    Public bordbanner2 As String
    Public bordbanner3 As String
    Public bordbanner4 As String
    Public bordbanner5 As String
    Public bordsectop As String
    Public bordsecbot As String
    Public hdstyletype As Integer
    Public buttstyletype As Integer
    Public oosthresh As Integer
    Public discen As Integer
    Public disc2en As Integer
    Public useoz As Integer
    Public hidecc As Integer
    Public searchconfig As String
    Public showoos As String
    Public stopoos As String
    Public oosmess As String
    Public popupclose As String
    Public mmstyle As String
    Public optinen As String
    Public minicarten As String
    Public fiximgen As String
    Public hidecimg As String
    ''' <summary>
    ''' The image sizes in this group are Integers that default to 0. The width and height fields
    ''' from listimgwidth onward are Strings instead, so they start as Nothing rather than zero.
    ''' </summary>
    Public fimgw As Integer
    Public fimgh As Integer
    Public limgw As Integer
    Public limgh As Integer
    Public gimgw As Integer
    Public gimgh As Integer
    Public galimgw As Integer
    Public galimgh As Integer
    Public cimgw As Integer
    Public cimgh As Integer
    Public CategorySmallImageWidth As Integer
    Public csimgh As Integer
    Public CategoryLargeImageWidth As Integer
    Public climgh As Integer
    Public iimgw As Integer
    Public iimgh As Integer
    Public imgwinw As Integer
    Public imgwinh As Integer
    Public ordwinw As Integer
    Public ordwinh As Integer
    Public alertwinw As Integer
    Public alertwinh As Integer
    Public listimgwidth As String
    Public listimgheight As String
    Public galimgwidth As String
    Public galimgheight As String
    Public gridimgwidth As String
    Public gridimgheight As String
    Public feaimgwidth As String
    Public feaimgheight As String
    Public cimgwidth As String
    Public cimgheight As String
    ''' <summary>
    ''' leftcolw, spacercolw, middlecolw, spacercolw2 and rightcolw are Integers that default to 0.
    ''' </summary>
    Public leftcolw As Integer
    Public spacercolw As Integer
    Public middlecolw As Integer
    Public spacercolw2 As Integer
    Public rightcolw As Integer
    Public SortOrder As String
    Public ord2 As String
    Public ord3 As String
    Public ord4 As String
    Public ord5 As String
    Public ord6 As String
    Public ord7 As String
    Public ord8 As String
    Public pagesortby As String
    Public pageviewby As String
    ''' <summary>
    ''' adminlevel, adminerrors and adminuserid start at 0, and adminuser starts as Nothing.
    ''' </summary>
    Public adminlevel As Integer
    Public adminerrors As Integer
    Public adminuserid As Integer
    Public adminuser As String
    Public firstlogin As String
    Public loginredirect As String
    Public defaultdbtest As String
    ''' <summary>
    ''' enforceSSL is the only Boolean field, and it defaults to False.
    ''' </summary>
    Public enforceSSL As Boolean
    Public emailserver As String
    Public emailport As String
    Public emailssl As String
    Public emailadmin As String
    Public passemail As String
    Public email5en As String
    Public smtpauthpass As String
    Public smtpauthuser As String
    Public smtpauthen As String
    ''' <summary>
    ''' These amounts are Doubles, which are binary floating point. Sums of decimal fractions may
    ''' not be exact; for example, 0.1 + 0.2 gives 0.30000000000000004. Code that compares or
    ''' displays such values needs rounding.
    ''' </summary>
    Public pditemprice As Double
    Public pdoptcatcount As Integer
    Public pdoptsubtotal As Double
    Public pdqtydiscountprice As Double
    Public currid As String
    Public newcurrid As String
    Public curr0a As String
    Public curr1 As String
    Public curr1a As String
    Public curr2 As String
    Public curr2a As String
    Public curr3 As String
    Public curr3a As String
    Public curr4 As String
    Public curr4a As String
    Public currid0 As String
    Public currid1 As String
    Public currid2 As String
    Public currid3 As String
    Public currid4 As String
    Public sPricelevel As String
    Public sEmail As String
    Public sName As String
    Public sCompany As String
    Public sStreet1 As String
    Public sStreet2 As String
    Public sCity As String
    Public sState As String
    Public sZip As String
    Public sCountry As String
    Public sCountrycode As String
    Public sPassword As String
    Public sTempkey As String
    Public sFirstName As String
    Public sLastName As String
    Public sPhone As String
    Public custpricelevel As String
    ''' <summary>
    ''' custpricedisc is a Double that starts at 0.0.
    ''' </summary>
    Public custpricedisc As Double
    Public sBillName As String
    Public sBillCompany As String
    Public sBillFirstname As String
    Public sBillLastname As String
    Public sBillstreet1 As String
    Public sBillstreet2 As String
    Public sBillcity As String
    Public sBillstate As String
    Public sBillcountry As String
    Public sBillZip As String
    Public sBillEmail As String
    Public sBillPhone As String
    Public sShipName As String
    Public sShipCompany As String
    Public sShipstreet1 As String
    Public sShipstreet2 As String
    Public sShipcity As String
    Public sShipstate As String
    Public sShipcountry As String
    Public sShipzip As String
    Public sDisccode As String
    Public sGiftcode As String
    Public sCarriername As String
    Public sRatemethod As String
    Public sTaxship As String
    Public sCctype As String
    Public sCcnoc As String
    Public sCcardno As String
    Public sCcardnohide As String
    Public sCccodehide As String
    Public sExpmonth As String
    Public sExpyear As String
    Public sCccode As String
    Public sIpaddr As String
    Public sShipFirstname As String
    Public sShipLastname As String
    Public sOrderdate As String
    Public sTracking As String
    Public sStatus As String
    Public sCartid As String
    Public sCctrxid As String
    Public sCcapproval As String
    Public sNotes As String
    Public sNotes2 As String
    Public sNotes3 As String
    Public sNotes4 As String
    Public sNotes5 As String
    Public sOrdertime As String
    ''' <summary>
    ''' The order amounts from dSalestax through dOrdergrandtotal are Doubles that start at 0.0.
    ''' Because they are binary floating point, a total built by adding them can differ from the
    ''' exact decimal sum in its last digits.
    ''' </summary>
    Public dSalestax As Double
    Public dSalestaxamt As Double
    Public dDiscamt As Double
    Public dDiscpct As Double
    Public dCarrierrate As Double
    Public dGiftamt As Double
    ''' <summary>
    ''' iOrderid through iItemcount are 32-bit Integers, with a top value of 2,147,483,647. VB
    ''' checks integer overflow by default, so an arithmetic result past that limit throws an
    ''' OverflowException instead of wrapping.
    ''' </summary>
    Public iOrderid As Integer
    Public iCustomerid As Integer
    Public iOrderno As Integer
    Public iShipresdel As Integer
    Public iItemcount As Integer
    ''' <summary>
    ''' dOrderweight is a Double and starts at 0.0.
    ''' </summary>
    Public dOrderweight As Double
    Public dTaxtotal As Double
    Public dDiscounts As Double
    Public dOrdersub As Double
    Public dTaxablesub As Double
    Public dOrdertotal As Double
    Public dOrdertaxtotal As Double
    Public dOrdergrandtotal As Double
    Public searchsql As String
    Public searchkeywords As String
    Public paginglinks As String
    Public pdsearchsymbol As String
    Public searchtype As String
    ''' <summary>
    ''' recordcount is an Integer that defaults to 0.
    ''' </summary>
    Public recordcount As Integer
    Public shead0 As String
    Public shead1 As String
    Public shead2 As String
    Public shead3 As String
    Public shead4 As String
    Public shead5 As String
    Public sfoot0 As String
    Public sfoot1 As String
    Public sfoot2 As String
    Public sfoot3 As String
    Public sfoot4 As String
    Public sfoot5 As String
    Public sfoot6 As String
    Public hideitemheading As String
    Public hideitemprice As String
    Public skipcurrfmt As String
    Public SkipNumberFormat As String
    Public skipdatefmt As String
    Public dateplaces1 As String
    Public dateplaces2 As String
    Public datesep1 As String
    Public datesep2 As String
    Public numsep1 As String
    Public numdec1 As String
    Public numdec2 As String
    Public fixnuminsql As String
    Public cursym1 As String
    Public cursym2 As String
    Public cursep1 As String
    Public curdec1 As String
    Public curdec2 As String
    Public primarycursym1 As String
    Public primarycursym2 As String
    Public primarycursep1 As String
    Public primarycurdec1 As String
    Public primarycurdec2 As String
    ''' <summary>
    ''' currrate is a Double that defaults to 0.0. Any amount multiplied by it before it is assigned
    ''' comes out as zero.
    ''' </summary>
    Public currrate As Double
    ''' <summary>
    ''' exportrowstart through TextSlotSeventeen are private strings that start as Nothing.
    ''' </summary>
    Dim exportrowstart As String
    Dim _apiUser As String
    Dim ApiPassword As String
    ''' <summary>
    ''' Inside this class the name Environment refers to this private field, not to the
    ''' System.Environment class. Class members take priority over imported namespaces during name
    ''' lookup, so System.Environment must be written in full here.
    ''' </summary>
    Dim Environment As String
    Dim ApiSignature As String
    Dim PaymentAction As String
    Dim TextSlotFifteen As String
    Dim TextSlotSixteen As String
    Dim TextSlotSeventeen As String
    Public formerror As String
    Public formaterror As String
    Public bodytagdata As String
    Public nosave As String
    Public spacercolh As String
    Public giftopt As String
    Public imenus As String
    Public imenucode As String
    Public googleanon As String
    Public googleanprof As String
    Public multicurren As String
    Public hassubcats As String
    Public updateminicart As String
    Public facepageon As String
    Public twitpageon As String
    Public facepageurl As String
    Public twitpageurl As String
    Public facelikeon As String
    Public facetwitimg As String
    Public twitshareon As String
    Public googlepluson As String
    Public pinterestpinon As String
    Public pinterestfollowon As String
    Public pinteresturl As String
    Public pinteresttext As String
    Public clickterms As String
    Public popuptype As String
    Public alertmessage As String
    Public mobileon As String
    Public hidemobilelinks As String
    Public hidemobilebanners As String
    Public mobileexc As String
    Public mobileinc As String
    Public mobileinc_string As String
    Public mobileexc_string As String
    Public mobilefs As String
    Public urlrewriteon As String
    Public verifyoptjavahtml As String
    Public discvalid As String
    Public giftvalid As String
    Public getadmintabsid As String
    Public admintabdata As String
    Public pdver As String
    Public nextpagefunction As String
    Public reviewen As String
    Public reviewapp As String
    Public itemreviewen As String
    Public inventoryerror As String
    Public inverrordetail As String
    Public pptoken As String
    Public ppexpressurl As String
    Public pubdelimchar As String
    Public authdelim As String
    Public discountmessage As String
    Public giftmessage As String
    Public gatewayen As String
    Public galleryon As String
    Public shoprewriteSql As String
    Public gotosecurepage As String
    Public pdloadfromcache As String
    Public httpresponse As String
    Public pdeventdata As String
    Public shopcrumbs As String
    Public defaultstate As String
    Public defaultcountry As String
    Public shopcaptcha As String
    Public admincaptcha As String
    Public strongpasswords As String
    Public admintimeout As String
    Public affileventlog As String
    Public shopeventlog As String
    Public admineventlog As String
    Public savecardcodes As String
    ''' <summary>
    ''' notes3en, notes4en and notes5en are Integers, and like the other Integer fields in this
    ''' group they start at 0.
    ''' </summary>
    Public notes3en As Integer
    Public notes4en As Integer
    Public notes5en As Integer
    Public reviewmax As Integer
    Public adminnxtpgtrx As Integer
    Public downen As Integer
    Public dynamiccontentonly As Integer
    Public tlshowsub As Integer
    Public hidebancorn As Integer
    Public secsround As Integer
    Public giften As Integer
    Public gifteonly As Integer
    Public giftauto As Integer
    Public wishen As Integer
    ''' <summary>
    ''' pdcount through autostlist are Integers that start at 0.
    ''' </summary>
    Public pdcount As Integer
    Public cacheen As Integer
    Public maxtrx As Integer
    Public maxiptrx As Integer
    Public checkoutflow As Integer
    Public shopflow As Integer
    Public currentpageitemid As Integer
    Public pdsecurepage As Integer
    Public submaxcols As Integer
    Public subpagetype As Integer
    Public compen As Integer
    Public imenuen As Integer
    Public imenuwidth1 As Integer
    Public imenuwidth2 As Integer
    Public autostlist As Integer
    ''' <summary>
    ''' The anresponse fields are strings that start as Nothing.
    ''' </summary>
    Public anresponse1 As String
    Public anresponse3 As String
    Public anresponse4 As String
    Public anresponse5 As String
    Public anresponse6 As String
    Public anresponse7 As String
    Public anresponse12 As String
    Public anresponse38 As String
    Public anresponse39 As String
    Public googleid As String
    Public googship As String
    Public googlekey As String
    Public googletranson As String
    Public googletranslang As String
    Public showgcoption As String
    Public authver As String
    Public ppipnen As String
    Public ppapicurrency As String
    Public showpbmoption As String
    Public showccoption As String
    Public showccvoption As String
    Public showppoption As String
    Public showppexpress As String
    Public show2coption As String
    Public showpfoption As String
    Public showwpoption As String
    Public showlpoption As String
    Public showcgoption As String
    Public showanoption As String
    Public showfdoption As String
    Public authtest As String
    Public processthecc As String
    Public pfmode As String
    Public ppsecuretoken As String
    Public ppsecuretokenid As String
    Public setupxml As String
    Public langxml As String
    Public encryptedxml As String
    ''' <summary>
    ''' setupxmldoc, langxmldoc and adminxmldoc are not created here. Each stays Nothing until an
    ''' XmlDocument is assigned, so calls such as SelectNodes on them throw before then.
    ''' </summary>
    Public setupxmldoc As XmlDocument
    Public langxmldoc As XmlDocument
    Public adminxmldoc As XmlDocument
    ''' <summary>
    ''' The XmlNode and XmlNodeList fields start as Nothing. SelectSingleNode returns Nothing when
    ''' no node matches, so a node field can still be Nothing after it has been assigned.
    ''' </summary>
    Public setupxmlnode As XmlNode
    Public langxmlnode As XmlNode
    Public adminxmlnode As XmlNode
    Public setupxmlNodes As XmlNodeList
    Public langxmlNodes As XmlNodeList
    Public adminxmlNodes As XmlNodeList
    Public Adddatanode As String
    ''' <summary>
    ''' readingpdsetup, writingpdsetup and writingxmldata are Integers that start at 0.
    ''' </summary>
    Public readingpdsetup As Integer
    Public writingpdsetup As Integer
    Public writingxmldata As Integer
    Public ppicjs_html As String
    Public ppmerchantid As String
    ''' <summary>
    ''' ppincontext is an Integer that defaults to 0.
    ''' </summary>
    Public ppincontext As Integer
#End Region

End Class
End Namespace
