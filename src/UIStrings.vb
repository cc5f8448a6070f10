' Builds a table of user-interface messages for bank-file import and export and reads entries back
' in the selected language. LoadSAFStrings fills a two-dimensional array whose rows are safStrings
' values and whose columns are SAFLanguageEnum values. SStr reads a row for the language in
' gSAFLanguage and splices caller arguments over each %s marker. Map_Str is the only writer of the
' array, and it fills empty saf_Est and saf_Rus slots with the saf_Eng text. LoadSAFStrings must
' run before the first SStr call, because until then the array is Nothing and indexing it throws a
' NullReferenceException.
Option Compare Text
Option Explicit On
Imports Mellaria.SAF.SAFTypeLibNET
Module UIStrings
    ''' <summary>
    ''' Language selector read on every SStr call. Its numeric value is used directly as the
    ''' strArray column, and a value outside saf_Eng..saf_Rus makes SStr return the saf_Eng text
    ''' instead.
    ''' </summary>
    Public gSAFLanguage As SAFLanguageEnum
    ''' <summary>
    ''' Message identifiers whose numeric values are also row indexes into strArray. Members number
    ''' consecutively from str_First = 0 in declaration order, so inserting one shifts every later
    ''' value. A new member must sit between str_First and str_Last and get its own block in
    ''' LoadSAFStrings, or its row stays unset and SStr yields no text for it.
    ''' </summary>
    Public Enum safStrings
        ''' <summary>
        ''' Sentinel for row 0. SStr refuses it, and LoadSAFStrings never maps it.
        ''' </summary>
        str_First = 0
        strFileMask
        strFileMaskXML
        str_ImpMessages
        str_ImportOK
        str_ExportOK
        str_NotImported
        str_ReplaceRate
        str_Error
        str_Warning
        str_Exporting
        str_Exported
        str_ErrorsWritten
        str_ErrDataError
        str_ErrExportCodesNotFound
        str_ErrInvalidTableFormat
        str_ErrInsertRecord
        str_ErrManyInvoices
        str_ErrBankCurMissing
        str_ErrNoInvoice
        str_ErrNotLocalVoucher
        str_ErrAmountIsEmpty
        str_ErrVoucherDate
        str_ErrRefNoEmpty
        str_ErrNoCorrectRows
        str_ErrBankDocExists
        str_ErrOwnerBAccMissing
        str_ErrOwnerCompanyMissing
        str_ErrPartnerBAccMissing
        str_ErrCurrencyMissing
        str_ErrPBalanceMissing
        str_ErrPartnerSWIFTMissing
        str_ErrFilePathsNotDefined
        str_ErrOpenGRCurrency
        str_ErrCurrNotImported
        str_ErrRateMissing
        str_ErrWrongBIC
        str_ErrLoadingXML
        str_ErrXML
        str_ErrOwnerSWIFTMissing
        str_ImportFinished
        str_ErrWrongOwnerIBAN
        str_BankAccountNoSpaces
        str_OwnerBankAccountNoSpaces
        str_BicNoSpaces
        str_OwnerNameTruncated
        str_ErrWrongIBAN
        str_CurrencyTruncated
        str_CountryTruncated
        str_CountryTruncatedM
        str_PartnerBankNameTruncated
        str_PartnerNameTruncated
        str_PartnerBankAddrTruncated
        str_ExplanationTruncated
        str_PartnerAddrTruncated

        ''' <summary>
        ''' The msg_ members continue the same numbering as the str_ members, and the blank line
        ''' above skips no value. The prefix has no effect on lookup.
        ''' </summary>
        msg_DontExist
        msg_DontExistM
        msg_OverwriteFile
        msg_RefNoExpl
        msg_NotFilled
        msg_AmountLen
        msg_AmountFLen
        msg_AmountNeg
        msg_PartnerName
        msg_Export
        msg_MyFirmaAccNo
        msg_AccountLen
        msg_TAmountNeg
        str_ErrOpenFile
        str_SAFRate
        str_ErrInitCurrency
        str_ErrTerminalRowFormat
        str_ErrTerminalMissing
        str_ExplanationEmpty
        str_OutGoOnly
        msg_NotBIC
        str_ImportMask_TextFiles_MASK
        str_DataFiles
        msg_WildCardAll
        ''' <summary>
        ''' Sentinel for the last row index. The ReDim sizes the table up to it, and SStr refuses it
        ''' and anything beyond.
        ''' </summary>
        str_Last
    End Enum

    ''' <summary>
    ''' First index is a safStrings value and second is a SAFLanguageEnum value. The array is
    ''' Nothing until LoadSAFStrings runs.
    ''' </summary>
    Private strArray(,) As String

    ''' <summary>
    ''' Rebuilds the whole table. The ReDim below discards any earlier contents, so a repeated call
    ''' gives a fresh fill rather than a merge. Each block sets sID and three text variables, then
    ''' hands them to Map_Str; because each block writes only its own row, block order does not
    ''' matter.
    ''' </summary>
    Public Sub LoadSAFStrings()

        Dim s_Rus As String
        Dim s_Est As String
        Dim s_Eng As String
        Dim sID As safStrings


        ' Allocates rows 0 through str_Last and columns 0 through 5. Every SAFLanguageEnum value
        ' that Map_Str uses as a column must lie in 0..5, or the assignment throws
        ' IndexOutOfRangeException.
        ReDim strArray(safStrings.str_Last, 5)

        ' This block passes the variables in the order Map_Str declares its parameters (s_Eng,
        ' s_Est, s_Rus). So the s_Eng text fills the saf_Eng column, and the empty s_Rus falls
        ' back to it.
        sID = safStrings.strFileMask
        ' Text before '|' is a label, and text after it is a ';'-separated pattern list. SStr
        ' fills both %s markers in order, so one argument "A" gives "(*A.mk)|*.mk;*.*" because the
        ' second marker becomes empty.
        s_Eng = "Swed bank file (*%s.mk)|*%s.mk;*.*"
        s_Est = "Swed andmevahetusfail (*%s.mk)|*%s.mk;*.*"
        s_Rus = ""
        Call Map_Str(sID, s_Eng, s_Est, s_Rus)

        ' From here on each call passes s_Rus first. The text held in s_Rus reaches Map_Str's
        ' s_Eng parameter and the saf_Eng column, while the empty s_Eng lands in the s_Rus
        ' parameter, so saf_Rus falls back to that same text. Keep this argument order when adding
        ' blocks, or the texts move between columns.
        sID = safStrings.strFileMaskXML
        ' Holds five %s markers, three in the label and two in the pattern list. SStr needs five
        ' arguments to fill them all, and any marker left without an argument is dropped.
        s_Rus = "Bank file (*%s.xml;*%s.txt;*%s.csv)|*.xml;*%s.txt;*%s.csv"
        s_Est = "Panga fail (*%s.xml;*%s.txt;*%s.csv)|*.xml;*%s.txt;*%s.csv"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        ' A text with no %s, like this one, comes back from SStr unchanged when called without
        ' arguments. If arguments are given anyway, SStr appends them after the text.
        sID = safStrings.str_ImpMessages
        s_Rus = "Import messages"
        s_Est = "Impordi tulemused"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_ImportOK
        s_Rus = "Data imported successfully"
        s_Est = "Andmete import õnnestus"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_ExportOK
        s_Rus = "Data exported successfully"
        s_Est = "Andmete eksport õnnestus"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        ' With the single argument 12, SStr splits the saf_Eng text into "Exported " and "
        ' payments" and returns "Exported 12 payments".
        sID = safStrings.str_Exported
        s_Rus = "Exported %s payments"
        s_Est = "Eksporditud %s makse(t)"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_ImportFinished
        s_Rus = "Import finished"
        s_Est = "Import lõpetatud"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_Exporting
        s_Rus = "Exporting payments"
        s_Est = "Eksporditakse makseid"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        ' The marker sits inside single quotes, so the spliced file name appears quoted in the
        ' message.
        sID = safStrings.str_ErrorsWritten
        s_Rus = "Errors written in file:'%s'"
        s_Est = "Vead kirjutatud faili:'%s'"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_NotImported
        s_Rus = "Records not imported"
        s_Est = "Importimata kirjed"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_ReplaceRate
        s_Rus = "Do You want to replace fixed rates?"
        s_Est = "Kas asendada kontrollkursid?"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        ' This text and the warning text below end in a space, so anything a caller appends stays
        ' separated from the prefix.
        sID = safStrings.str_Error
        s_Rus = "ERROR. "
        s_Est = "VIGA. "
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_Warning
        s_Rus = "WARNING. "
        s_Est = "HOIATUS. "
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_ErrWrongBIC
        s_Rus = "BIC number is not Swedbank BIC"
        s_Est = "Saaja panga BIC number peab olema Swedbanki oma"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        ' Ends with ": " and has no marker. Detail can be appended by the caller or passed as an
        ' argument, which SStr also adds at the end.
        sID = safStrings.str_ErrDataError
        s_Rus = "Data import error: "
        s_Est = "Viga andmete impordil: "
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_ErrExportCodesNotFound
        s_Rus = "Export codes for %s not found"
        s_Est = "Puuduvad %s koodid"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_ErrInvalidTableFormat
        s_Rus = "Import table in wrong format"
        s_Est = "Imporditavad andmed on vale struktuuriga"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_ErrInsertRecord
        s_Rus = "Error on inserting record!"
        s_Est = "Viga kirje lisamisel!"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_ErrOwnerSWIFTMissing
        s_Rus = "Owner's bank BIC code is missing"
        s_Est = "Omafirma panga BIC kood puudub"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_BankAccountNoSpaces
        s_Rus = "Receiver bank account:'%s', spaces eliminated"
        s_Est = "Saaja arveldusarve:'%s', tühikud eemaldatud"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_OwnerBankAccountNoSpaces
        s_Rus = "Owner bank account:'%s', spaces eliminated"
        s_Est = "Omafirma arveldusarve:'%s', tühikud eemaldatud"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_BicNoSpaces
        s_Rus = "Bank BIC/SWIFT:'%s', spaces eliminated"
        s_Est = "Panga BIC/SWIFT:'%s', tühikud eemaldatud"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_OwnerNameTruncated
        s_Rus = "Owner name truncated to 70 symbols"
        s_Est = "Omafirma nimi piirati 70 sümbolini"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_ErrWrongIBAN
        s_Rus = "Receiver's IBAN:'%s' is not correct"
        s_Est = "Saaja IBAN:'%s' ei ole õige"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        ' Two markers. With arguments "EURO" and "EUR" the saf_Eng text reads "Currency:'EURO'
        ' length should be 3 symbols, truncated to:'EUR'". The table only holds the message and
        ' does no truncating itself.
        sID = safStrings.str_CurrencyTruncated
        s_Rus = "Currency:'%s' length should be 3 symbols, truncated to:'%s'"
        s_Est = "Valuuta:'%s' tähise pikkus peab olema 3 sümbolit, muudetud:'%s'"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_CountryTruncated
        s_Rus = "Country:'%s' length should be 2 symbols, truncated to:'%s'"
        s_Est = "Riigi:'%s' tähise pikkus peab olema 2 sümbolit, muudetud:'%s'"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_CountryTruncatedM
        s_Rus = "Country:'%s' length on personal account should be 2 symbols, truncated to:'%s'"
        s_Est = "Riigi:'%s' tähise pikkus isikukaardil peab olema 2 sümbolit, muudetud:'%s'"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_ExplanationTruncated
        s_Rus = "Explanation truncated to 140 symbols"
        s_Est = "Selgitus piirati 140 sümbolini"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_PartnerAddrTruncated
        s_Rus = "Receiver address truncated to 70 symbols"
        s_Est = "Saaja aadress piirati 70 sümbolini"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_PartnerBankNameTruncated
        s_Rus = "Receiver bank name truncated to 70 symbols"
        s_Est = "Saaja panga nimi piirati 70 sümbolini"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_PartnerBankAddrTruncated
        s_Rus = "Receiver bank address truncated to 70 symbols"
        s_Est = "Saaja panga aadress piirati 70 sümbolini"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_PartnerNameTruncated
        s_Rus = "Receiver name truncated to 70 symbols"
        s_Est = "Saaja nimi piirati 70 sümbolini"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_ErrNoCorrectRows
        s_Rus = "Import file does not contain correct records!"
        s_Est = "Imporditav fail ei sisalda õigeid kirjeid!"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_ErrRefNoEmpty
        s_Rus = "Reference number is empty!"
        s_Est = "Viitenumber on tühi!"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_ErrVoucherDate
        s_Rus = "Voucher date in closed period!"
        s_Est = "Makse kuupäev on suletud perioodis!"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_ErrAmountIsEmpty
        s_Rus = "Amount is empty!"
        s_Est = "Summa on täitmata!"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_ErrNotLocalVoucher
        s_Rus = "Record is not local voucher!"
        s_Est = "Kirje ei ole kodumaine makse!"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        ' Ends after a "(amount; reference no)" hint and has no marker. Arguments are added in
        ' order directly after the text with nothing between them, so any separator must be part
        ' of the arguments.
        sID = safStrings.str_ErrNoInvoice
        s_Rus = "Invoice does not exists in SAF (amount; reference no): "
        s_Est = "SAFis ei leidu vastavat arvet (summa; viitenumber) : "
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_ErrManyInvoices
        s_Rus = "There are more than one invoice in SAF (amount; reference no): "
        s_Est = "SAFis leidub mitu vastavat arvet (summa; viitenumber) : "
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_ErrBankDocExists
        s_Rus = "There are already bank document in SAF (amount; reference no): "
        s_Est = "SAFis leidub juba vastav tasumine (summa; viitenumber) : "
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_ErrOwnerBAccMissing
        s_Rus = "Owner bank account is missing!"
        s_Est = "Omafirma pangakonto puudub!"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_ErrOwnerCompanyMissing
        s_Rus = "Owner company name is missing!"
        s_Est = "Omafirma nimetus puudub!"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_ErrPartnerBAccMissing
        s_Rus = "Receiver bank account is missing"
        s_Est = "Saaja arveldusarve puudub"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_ErrCurrencyMissing
        s_Rus = "Document currency is missing!"
        s_Est = "Dokumendi valuuta puudub!"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_ErrPBalanceMissing
        s_Rus = "Payment balance code is missing!"
        s_Est = "EP maksebilansi kood puudub!"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_ErrPartnerSWIFTMissing
        s_Rus = "Partner's SWIFT code is missing!"
        s_Est = "Partneri SWIFT kood puudub!"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_ErrBankCurMissing
        s_Rus = "Missing description for bank account %s!"
        s_Est = "SAFis puudub pangakonto %s kirjeldus"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)
        sID = safStrings.str_ErrFilePathsNotDefined
        s_Rus = "Import, Out or Errors folders not defined"
        s_Est = "Valesti defineeritud kaustad Import, Out ja Errors"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)
        sID = safStrings.str_ErrOpenGRCurrency
        s_Rus = "Error opening Currency table!"
        s_Est = "Viga valuutade tabeli avamisel!"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)
        sID = safStrings.str_ErrCurrNotImported
        s_Rus = "These rates were not imported, because their allowed fluctuation is 0:"
        s_Est = "Järgmised kursid jäid importimata, sest nende hälve ei ole lubatud:"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)
        sID = safStrings.str_ErrRateMissing
        s_Rus = "Conversion rate is missing!"
        s_Est = "Valuutakurss puudub!"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)
        sID = safStrings.str_ErrWrongOwnerIBAN
        s_Rus = "Owner's IBAN:'%s' is not correct"
        s_Est = "Omafirma IBAN:'%s' ei ole õige"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)
        sID = safStrings.str_ErrOpenFile
        s_Rus = "Error on opening import file!"
        s_Est = "Viga importfaili avamisel!"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)
        sID = safStrings.str_ErrLoadingXML
        s_Rus = "Invalid XML file. Cannot load."
        s_Est = "Vigane XML fail"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)
        sID = safStrings.str_ErrXML
        s_Rus = "Invalid XML structure"
        s_Est = "Vigane XMLi struktuur"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_SAFRate
        s_Rus = "SAF rate"
        s_Est = "SAFis"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.msg_DontExist
        s_Rus = "Report has no data."
        s_Est = "Andmed puuduvad."
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.msg_DontExistM
        s_Rus = "No data to export"
        s_Est = "Eksportimiseks andmed puuduvad"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        ' The file-name argument replaces %s mid-sentence. Called with no argument, the text comes
        ' back with the literal %s still in it, because splicing runs only when at least one
        ' argument is given.
        sID = safStrings.msg_OverwriteFile
        s_Rus = "File %s already exists. Overwrite?"
        s_Est = "Fail %s on juba olemas, kas kirjutada üle?"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.msg_RefNoExpl
        s_Rus = "Reference number and Explanation are empty. At least one of them must be."
        s_Est = "Selgitus ja viitenumber puuduvad. Vähemalt üks neist peab olema täidetud."
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.msg_NotFilled
        s_Rus = "DocNo must be filled."
        s_Est = "Väli Dok nr peab olema täidetud."
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.msg_AmountLen
        s_Rus = "Amount is bigger than 12 symbols."
        s_Est = "Summa pikkus on suurem kui 12 sümbolit."
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.msg_AmountFLen
        s_Rus = "Amount is bigger than 15 symbols."
        s_Est = "Summa pikkus on suurem kui 15 sümbolit."
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)


        sID = safStrings.msg_AccountLen
        s_Rus = "Account is bigger than 20 symbols."
        s_Est = "Konto pikkus on suurem kui 20 sümbolit."
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)


        sID = safStrings.msg_AmountNeg
        s_Rus = "Amount is negative or null."
        s_Est = "Summa on negatiivne või null."
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.msg_TAmountNeg
        s_Rus = "Total amount is negative or null. Maybe all bank accounts or partner names are empty."
        s_Est = "Kogu summa on negatiivne või null. Võib olla ükski arveldusarve ei ole täidetud."
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.msg_PartnerName
        s_Rus = "Partner name is missing or invalid."
        s_Est = "Makse saaja asutuse nimi puudub või vigane."
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.msg_Export
        s_Rus = "Exporting data... "
        s_Est = "Andmete eksportimine..."
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)
        sID = safStrings.msg_MyFirmaAccNo
        s_Rus = "Own company bank account number not defined"
        s_Est = "Omafirma pangakonto ei ole määratud"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_ErrInitCurrency
        s_Rus = "Error initializing currency rates import!"
        s_Est = "Viga valuutakursside impordi initsialiseerimisel!"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_ErrTerminalRowFormat
        s_Rus = "Swedbank terminal row description format not valid!"
        s_Est = "Fail sisaldab vales formaadis terminali makse ridu!"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_ErrTerminalMissing
        s_Rus = "Swedbank terminal code is missing!"
        s_Est = "Swedbank terminali kood puudub!"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_ExplanationEmpty
        s_Rus = "Explanation is empty!"
        s_Est = "Selgitus on tühi!"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_OutGoOnly
        s_Rus = "Only outgo documents can be exported"
        s_Est = "Saab eksportida ainult väljamineku dokumente"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.msg_NotBIC
        s_Rus = "BIC:'%s' is not correct"
        s_Est = "BIC:'%s' ei ole õige"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        ' Four markers, two in the label and two in the pattern list. The trailing *.* entry has
        ' none and is returned as stored.
        sID = safStrings.str_ImportMask_TextFiles_MASK
        s_Rus = "Bank statement file (*%s.imp;*%s.txt)|*%s.imp;*%s.txt;*.*"
        s_Est = "Panga väljavõtte fail (*%s.imp;*%s.txt)|*%s.imp;*%s.txt;*.*"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        sID = safStrings.str_DataFiles
        s_Rus = "XML file (*%s.xml)|*%s.xml;*.*"
        s_Est = "XML fail (*%s.xml)|*%s.xml;*.*"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

        ' Passing "x" twice yields "All files (*x.*)|*x.*" for the saf_Eng column.
        sID = safStrings.msg_WildCardAll
        s_Rus = "All files (*%s.*)|*%s.*"
        s_Est = "Kõik failid (*%s.*)|*%s.*"
        s_Eng = ""
        Call Map_Str(sID, s_Rus, s_Est, s_Eng)

    End Sub

    ''' <summary>
    ''' Returns the row for sID in the current language, with Params spliced over its %s markers. An
    ''' sID outside 1 through str_Last minus 1 returns an empty string.
    ''' </summary>
    Public Function SStr(ByVal sID As safStrings, ByVal ParamArray Params() As Object) As String
        Dim x, y As Integer
        Dim s As String
        Dim s_Pref() As String
        s = ""
        ' Row 0 (str_First), str_Last and anything beyond are refused, as are negative values. All
        ' of these take the Else branch without touching the table.
        If CInt(sID) > 0 And CInt(sID) < (CInt(safStrings.str_Last)) Then
            ' The range test relies on the numeric order of SAFLanguageEnum. Any value from
            ' saf_Eng to saf_Rus inclusive is read as a column, and anything else leaves s empty
            ' for the fallback below.
            If gSAFLanguage >= SAFLanguageEnum.saf_Eng And _
                gSAFLanguage <= SAFLanguageEnum.saf_Rus Then _
                s = strArray(CInt(sID), CInt(gSAFLanguage))
            ' Uses the saf_Eng column when the chosen slot is empty or was skipped above. Map_Str
            ' already puts that text into empty saf_Est and saf_Rus slots, so this step mainly
            ' serves out-of-range languages.
            If Len(s) = 0 Then s = strArray(CInt(sID), SAFLanguageEnum.saf_Eng)
            ' With no arguments the ParamArray is an empty array whose UBound is -1. In that case
            ' the stored text, markers included, is returned as it is.
            If UBound(Params) >= 0 Then
                ' Splitting on "%s" gives one more piece than there are markers, so piece x
                ' precedes marker x. A text without markers gives a single piece.
                s_Pref = Split(s, "%s")
                s = ""
                y = UBound(Params)
                ' Loops to whichever index is larger, so neither surplus pieces nor surplus
                ' arguments are lost.
                If UBound(s_Pref) > y Then y = UBound(s_Pref)
                ' Appends piece 0, argument 0, piece 1, argument 1, and so on. For example, "File
                ' %s already exists. Overwrite?" with arguments "a.txt" and "b" gives "File a.txt
                ' already exists. Overwrite?b". With too few arguments, the unmatched markers
                ' vanish.
                For x = 0 To y
                    If x <= UBound(s_Pref) Then _
                        s = s & s_Pref(x)
                    If x <= UBound(Params) Then _
                        s = s & CStr(Params(x))

                Next
            End If
        Else
            ' Same empty result as the initial value, so an out-of-range sID never reaches the
            ' table.
            s = ""
        End If
        SStr = s

    End Function

    ''' <summary>
    ''' Stores one row. The s_Eng text always goes to the saf_Eng column, while saf_Est and saf_Rus
    ''' take their own text only when it is non-empty and otherwise take the s_Eng text. Arguments
    ''' match by position, not by the caller's variable names. ByRef has no effect on callers
    ''' because nothing is assigned to the parameters.
    ''' </summary>
    Private Sub Map_Str(ByRef sID As safStrings, ByRef s_Eng As String, ByRef s_Est As String, Optional ByRef s_Rus As String = "")
        strArray(CInt(sID), SAFLanguageEnum.saf_Eng) = s_Eng
        ' Len returns 0 for Nothing as well as for an empty string, so an unset argument falls
        ' back the same way.
        strArray(CInt(sID), SAFLanguageEnum.saf_Est) = If(Len(s_Est) > 0, s_Est, s_Eng)
        strArray(CInt(sID), SAFLanguageEnum.saf_Rus) = If(Len(s_Rus) > 0, s_Rus, s_Eng)
    End Sub
End Module
