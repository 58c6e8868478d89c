''' <summary>
''' Holds a flat record of parameter values as auto-implemented properties, inherits from DTO, and
''' adds no methods or checks of its own. All values except OPD_MINDOB (a DateTime) and Opn_Round
''' (an Int32) are Strings. Any numeric, date or yes/no meaning in those Strings must be parsed or
''' tested by the code that fills or reads the object. Only OPC_BLOCKCONSOLBILLPEND gets a value at
''' construction. Every other String starts as Nothing until assigned. The class itself enforces no
''' order of assignment and no relationship between properties.
''' </summary>
Public Class OpParamDto
    Inherits DTO



    ''' <summary>
    ''' Like every String property here, this accepts any text, including Nothing or an empty
    ''' string. The class does no trimming or validation, so format rules must be kept by whoever
    ''' sets or reads it.
    ''' </summary>
    Public Property OPC_PRKEY As String
    Public Property OPN_HOLIDAY As String
    Public Property OPC_CHAR As String
    Public Property OPN_RENPRD As String
    Public Property OPC_REGCODE As String
    Public Property OPC_CONCODE As String
    Public Property OPC_RENCODE As String
    Public Property OPC_ADVCODE As String
    Public Property OPC_SPLCODE As String
    Public Property OPC_MLCCODE As String
    Public Property OPN_BACKDAYS As String
    Public Property OPC_PREPRINT As String
    ''' <summary>
    ''' This date-like value is a String, unlike OPD_MINDOB. Callers must parse it, and they must
    ''' handle Nothing, empty or badly formatted text before treating it as a date.
    ''' </summary>
    Public Property OPD_WDATE As String
    ''' <summary>
    ''' This amount and the other amount fields are held as text. Arithmetic needs an explicit
    ''' conversion, and that conversion fails or throws on Nothing or non-numeric text unless the
    ''' caller guards it.
    ''' </summary>
    Public Property OPN_AMOUNT As String
    Public Property OPN_ACH_AMOUNT As String
    Public Property OPN_TOD_AMOUNT As String
    Public Property OPN_ADNPETT As String
    Public Property OPC_FIRST As String
    Public Property OPC_COLL As String
    Public Property OPN_LASTVISIT As String
    Public Property OPC_MODIFYCONSULT As String
    Public Property OPC_MODIFYADVBOOK As String
    Public Property OPC_MODIFYSPLFEE As String
    Public Property OPC_PTCODE As String
    ''' <summary>
    ''' This is one of only two non-String properties. DateTime is a value type, so this is never
    ''' Nothing; a new instance holds DateTime.MinValue until assigned. Code that needs to tell "not
    ''' set" from a real value must compare against DateTime.MinValue rather than Nothing.
    ''' </summary>
    Public Property OPD_MINDOB As DateTime
    Public Property OPN_GRMONDAY As String
    Public Property OPN_FORWARD As String
    Public Property OPN_BACKWARD As String
    Public Property OPC_CHARTROOMWISE As String
    Public Property OPC_BILLPRINT As String
    Public Property OPC_RECPRINT As String
    Public Property OPC_BILLPORT As String
    Public Property OPC_RECPORT As String
    Public Property OPN_FORWREC As String
    Public Property OPN_BACKREC As String
    Public Property OPC_RECFORM As String
    Public Property OPC_BILLFORM As String
    Public Property OPD_PATIENTREC As String
    Public Property OPC_NAMEEDIT As String
    Public Property OPN_RECPNO As String
    Public Property OPC_PREREC As String
    Public Property OPC_DOCVISIT As String
    Public Property OPC_BILLSL As String
    Public Property OPC_LISTALL As String
    Public Property OPC_VISBILL As String
    Public Property OPC_DOCWISENEW As String
    Public Property OPC_RENTYPE As String
    Public Property OPC_DOCFEES As String
    Public Property OPC_ISSUNEW As String
    Public Property OPC_ADMISSCHK As String
    Public Property OPC_PRINT As String
    Public Property OPN_BILLPENDNO As String
    Public Property OPN_OLDRECEIPTNO As String
    Public Property OPC_REGVISIT As String
    Public Property OPD_VISITDATE As String
    Public Property OPD_BILLDATE As String
    Public Property OPC_ACCEPTAUTHORITY As String
    Public Property OPC_MODIFYRATE_BILLING As String
    Public Property OPC_MODIFYRATE_MLC As String
    Public Property OPC_TOKEN_CHK As String
    Public Property OPC_MODIFYADMFEES As String
    Public Property OPC_ROOMRATE As String
    Public Property MAXAGECODE As String
    Public Property MAXAGE As String
    Public Property OPC_MEDREQ_VISIT As String
    Public Property OPC_BARCODEPORT As String
    Public Property OPC_BARCODEPRINT As String
    Public Property OP_DEPENDENT As String
    Public Property PTN_SELECTION As String
    Public Property OPC_SMS As String
    Public Property OPC_CHARTIN As String
    Public Property OPC_MCSLNO As String
    Public Property OPC_CROSSCODE As String
    Public Property OP_SMS_DELIMETER As String
    Public Property OPC_ADVBKIN_ISSFILE As String
    Public Property DOB_REQD As String
    Public Property STICKER_FW As String
    Public Property STICKER_BW As String
    Public Property DOB_AUTOCAL As String
    Public Property OPC_ISSUEFILE_CNTWISE As String
    Public Property OPC_PATNAMESPLIT As String
    Public Property OPC_NATION As String
    Public Property OPC_BARCODE_REGSCREEN As String
    Public Property OPC_VSCFIRST As String
    Public Property OPN_ADVREFNO As String
    Public Property OPC_AUTOCHAROUT As String
    Public Property OPN_BILLFORWARD As String
    Public Property OPN_BILLBACKWARD As String
    Public Property OPC_OPER As String
    Public Property OPC_THER As String
    Public Property OPC_ANEST As String
    Public Property OPC_ANEST2 As String
    Public Property OPC_MEDCCODE As String
    Public Property OPC_CHIEF As String
    Public Property OPC_1STASST As String
    Public Property OPC_2NDASST As String
    Public Property OPC_3RDASST As String
    Public Property OPC_GUEST As String
    Public Property OPC_PASSREQ As String
    Public Property OPC_TAKENUSERREQ As String
    Public Property OPC_VISITBASEDOPCREDIT As String
    Public Property OPC_PASSREQ_CONSOLIDATE As String
    Public Property OPC_PAYROLL As String
    Public Property OPC_STAFFCRCOCODE As String
    Public Property OPC_STAFFSCCODE As String
    Public Property OPN_NETDECROUND As String
    Public Property OPC_NEWREGTYPE As String
    Public Property OPC_INSCARDPATH As String
    Public Property OPC_INSCARDSAVEMODE As String
    Public Property OPC_INSCARDIMGE As String
    Public Property OPC_INSPAYMODE As String
    Public Property OPC_AUTOAPPOINTMENTCANCEL As String
    Public Property OPC_DOCATTACH_CONSOLIDATE As String
    Public Property OPC_VISIT_GRACEMINUTES As String
    Public Property OPC_TOKENENTRY As String
    Public Property OPC_PATIENTIMAGEPATH As String
    Public Property OPC_SHOWIMAGE As String
    Public Property OPN_APPOINTUKNO As String
    Public Property OPC_OPRECORD As String
    Public Property OPC_PTNOSTARTCHAR As String
    Public Property OPC_APPFROM_APPPLUS As String
    Public Property OPN_LAOPNO As String
    Public Property OPN_IDLETIME As String
    Public Property OPC_MARKMESSAGE As String
    Public Property OPC_CONSENDPRINT As String
    Public Property OPC_SHOWMOB_INAPPPRINT As String
    Public Property OPC_ALLVISITSEL_CONSOLIDATE As String
    Public Property OPC_MOBILEREQ_NEWREG As String
    Public Property OPC_REGREQ_NEWREG As String
    Public Property OPC_NATIONALIDFORMAT As String
    Public Property OPC_CARD_REGSCREEN As String
    Public Property OPC_ZEROBILLPDCODE As String
    Public Property OPC_OUCODE As String
    Public Property OPC_ACCEPTDISCOUNTCATEGORY As String
    Public Property OPC_RESETMRDYEARLYSERNO As String
    Public Property OPN_CROSSCONSULTDAYS As String
    Public Property OPC_MRDYEARLYSERNO_REQ As String
    Public Property OPC_PATNOGENMODE As String
    Public Property OPC_GUARDIANAMEREQ As String
    Public Property OPC_SENCITIZEN_PTCODE As String
    Public Property OPN_SENCITIZEN_AGELIMIT As String
    Public Property OPC_FOREIGNSCCODE As String
    Public Property OPN_BILLNO As String
    Public Property OPN_VSNEW As String
    Public Property OPN_REGFEE As String
    Public Property OPN_RENFEE As String
    Public Property OPN_ADVFEE As String
    Public Property OPN_SPLFEE As String
    Public Property OPN_ADVBOOK As String
    Public Property OPN_MLC As String
    Public Property OPN_VSNO As String
    Public Property OPN_PETTYNO As String
    Public Property OPN_APPNO As String
    Public Property OPN_ARNO As String
    Public Property OPC_BILLOUTLET As String
    ''' <summary>
    ''' The lower-case and mixed-case names further down are ordinary members like the upper-case
    ''' ones. Visual Basic identifiers are case-insensitive, so a new property whose name differs
    ''' from an existing one only by letter case will not compile.
    ''' </summary>
    Public Property opc_billcounter As String
    Public Property opc_docstopalertinterval As String
    Public Property PDC_DESC As String
    Public Property IPC_SEPTBROUGHTDEADSLNO As String
    Public Property OPC_REFUNDWITHREQ As String
    Public Property opc_obproccode As String
    ''' <summary>
    ''' This is a separate property from OPC_ISSUNEW, because the spellings differ by one letter,
    ''' not just by case. Each holds its own value, and setting one does not change the other.
    ''' </summary>
    Public Property opc_issuenew As String
    Public Property opc_appointmentsms As String
    Public Property opc_issfiletype2 As String
    Public Property mhc_docwiseregren As String

    Public Property mhc_retassamebilltype As String
    Public Property MHC_USERWISECASHCLOSE As String
    Public Property opc_sep_cashcollection As String
    Public Property opc_cptentryinbilling As String
    Public Property opc_patinfofromcardreader As String
    Public Property MHC_DEPOSITBANKREQ As String
    Public Property MHC_CUSTOMTOKDISP As String
    Public Property bl_code As String
    Public Property hoc_creditcardexpdt As String
    Public Property OPC_PHOUTLET As String
    Public Property OPC_PHCOUNTER As String
    Public Property OPC_PHBILLADD As String
    Public Property CNC_CASHTYPE As String
    Public Property CNC_CREDITTYPE As String
    Public Property CNC_COMPLITYPE As String
    Public Property CNC_OPCREDITTYPE As String
    Public Property OPC_PTBILLFEEBACK As String
    Public Property OPC_BACKDAYSEDITMODE As String
    Public Property opvisitclosedays As String
    ''' <summary>
    ''' This has no link to OPC_NATIONALIDFORMAT. They are two independent auto-properties, so a
    ''' value written to one is not seen through the other, and callers must use the same one
    ''' consistently.
    ''' </summary>
    Public Property NationalIdFormat As String
    Public Property MobileNumberFormat As String
    Public Property AdvanceRefundWithRequest As String
    Public Property Opc_Rounding As String

    Public Property Opc_Rndtype As String
    ''' <summary>
    ''' Typed as Int32, so it starts at 0 rather than Nothing, while Opc_Rounding and Opc_Rndtype
    ''' beside it are Strings. Nothing here relates the three, so combining them is up to the
    ''' caller.
    ''' </summary>
    Public Property Opn_Round As Int32
    ''' <summary>
    ''' This is the only property with an initializer, so every new instance reports "N" here even
    ''' if the code that fills it never assigns this field. Removing the initializer would make it
    ''' start as Nothing, and callers that compare it with "N" would then see a different value for
    ''' unfilled objects.
    ''' </summary>
    Public Property OPC_BLOCKCONSOLBILLPEND As String = "N"
End Class
