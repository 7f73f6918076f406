' Keeps the program's user-facing messages in English, Estonian and Russian and returns them in
' the language held in gSAFLanguage. LoadSAFStrings must run first: it sizes strArray from the
' enum's last value and fills each row through Map_Str, which copies the English text into any
' language left empty. SStr then reads the row for the current language, falls back to English,
' and swaps each %s marker for the next argument in order.
Option Compare Text
Option Explicit On
Imports Mellaria.SAF.Esta
Imports Mellaria.SAF.SAFTypeLibNET
Module UIStrings

    ''' <summary>
    ''' Values index the rows of strArray. str_First and str_Last are bounds only, and SStr returns
    ''' "" for them. A new message goes before str_Last, with str_Last raised to match.
    ''' </summary>
    Public Enum safStrings
        str_First = 0
        str_ImportOK = str_First + 1
        str_ExportOK = str_First + 2

        strFileMask = str_First + 3

        str_ImportBank = str_First + 4
        str_Date = str_First + 5
        str_ImportStructure = str_First + 6
        str_Import = str_First + 7

        str_ErrDataError = str_First + 8
        str_ExpDataError = str_First + 9

        str_ErrExportCodesNotFound = str_First + 10
        str_ErrLoadingXML = str_First + 11
        str_ErrXML = str_First + 12
        str_ZipFileProblem = str_First + 13

        str_OverwriteFile = str_First + 14

        str_NoData = str_First + 15
        str_ErrOwnerData = str_First + 16
        str_ErrDefaultRegisters = str_First + 17

        str_ErrInsertRecord = str_First + 18
        str_ErrAdd = str_First + 19
        str_MesFormCaption = str_First + 20

        str_EnumeratingContexts = str_First + 21
        str_InsertingData = str_First + 22
        str_ExportingData = str_First + 23
        str_ErrLenCompanyRefNo = str_First + 24
        str_Last = str_First + 25
    End Enum
    ''' <summary>
    ''' Rows are safStrings values and columns are SAFLanguageEnum values. It stays Nothing until
    ''' LoadSAFStrings runs, so a call to SStr before that fails on its first read.
    ''' </summary>
    Dim strArray(,) As String

    Public gSAFLanguage As SAFLanguageEnum
    Public Sub LoadSAFStrings()
        ' ReDim bounds are inclusive, so rows run to str_Last and columns to saflngRUS. A message
        ' numbered above str_Last would index past the end in Map_Str.
        ReDim strArray(safStrings.str_Last, SAFLanguageEnum.saflngRUS)
        '3. ENG
        '4. EST
        '5. RUS
        Map_Str(safStrings.str_ImportOK, "Data import finished", "Andmete import lõpetatud")
        Map_Str(safStrings.str_ExportOK, "Data export finished", "Andmete eksport lõpetatud")
        Map_Str(safStrings.strFileMask, "XBRL file (*%s.zip)|*%s.zip", "XBRL fail (*%s.zip)|*%s.zip")
        Map_Str(safStrings.str_ImportBank, "Import Invoices...", "Arvete import...")
        Map_Str(safStrings.str_Date, "Date", "Kuupäev")
        Map_Str(safStrings.str_ImportStructure, "Loading file structure...", "Faili struktuuri lugemine...")
        Map_Str(safStrings.str_Import, "Import data...", "Andmete import...")

        Map_Str(safStrings.str_ErrDataError, "Data import error: ", "Viga andmete impordil: ")
        Map_Str(safStrings.str_ExpDataError, "Data export error: ", "Viga andmete ekspordil: ")

        Map_Str(safStrings.str_ErrExportCodesNotFound, "Export codes for %s not found", "Puuduvad %s koodid")
        Map_Str(safStrings.str_ErrLoadingXML, "Invalid XML file. Cannot load.", "Viga XML faili avamisel.")
        Map_Str(safStrings.str_ErrXML, "Invalid XML structure", "Vigane XMLi struktuur")
        Map_Str(safStrings.str_ZipFileProblem, "Creating zip file failed", "Zip faili tekitamine ebaõnnestus")

        Map_Str(safStrings.str_OverwriteFile, "File %s already exists. Overwrite?", "Fail %s on juba olemas, kas kirjutada üle?")
        Map_Str(safStrings.str_NoData, "No data to export", "Andmed puuduvad")
        Map_Str(safStrings.str_ErrOwnerData, "Owner data missing!", "Omafirma andmed puudu!")
        Map_Str(safStrings.str_ErrDefaultRegisters, "Default registers missing!", "Vaikimisi registrid puudu!")
        Map_Str(safStrings.str_ErrInsertRecord, "Can not insert record", "Kirje lisamine ebaõnnestus!")

        Map_Str(safStrings.str_ErrAdd, "Can not add ", " lisamine ebaõnnestus!")
        Map_Str(safStrings.str_MesFormCaption, "SAF import log", "SAF import log")

        Map_Str(safStrings.str_EnumeratingContexts, "Enumerating contexts...", "Kontekstide enumereerimine...")
        Map_Str(safStrings.str_InsertingData, "Insert rows in temp table...", "Andmete kogumine...")
        Map_Str(safStrings.str_ExportingData, "Exporting data...", "Andmete eksport...")
        Map_Str(safStrings.str_ErrLenCompanyRefNo, "Registration code is longer than 15 characters", "Registrikood on pikem kui 15 märki")
    End Sub
    Public Function SStr(ByVal sID As safStrings, ByVal ParamArray Params() As Object) As String
        Dim sRead As String = ""
        ' The bounds and any value outside the inner range give an empty string without reading
        ' strArray.
        If sID > safStrings.str_First And sID < safStrings.str_Last Then
            ' A language outside the loaded columns leaves sRead empty, and the next step turns
            ' that into the English text.
            If gSAFLanguage >= SAFLanguageEnum.saflngENG And gSAFLanguage <= SAFLanguageEnum.saflngRUS Then
                sRead = strArray(sID, gSAFLanguage)
            End If
            If Len(sRead) = 0 Then
                sRead = strArray(sID, SAFLanguageEnum.saflngENG)
            End If
            ' With no arguments, UBound(Params) is -1, so any %s stays in the text as written.
            If UBound(Params) >= 0 Then
                Dim sSpl() As String, sResult As String
                Dim I As Integer, iCnt As Integer
                sSpl = Split(sRead, "%s", , vbTextCompare)
                sResult = ""
                iCnt = UBound(Params)
                If iCnt < UBound(sSpl) Then iCnt = UBound(sSpl)
                For I = 0 To iCnt
                    If I <= UBound(sSpl) Then sResult &= sSpl(I)
                    If I <= UBound(Params) Then sResult &= CStr(Params(I))
                Next I
                sRead = sResult
            End If
        Else
            sRead = ""
        End If
        SStr = sRead
    End Function
    ''' <summary>
    ''' An empty Estonian or Russian text stores the English one instead, so a row filled here is
    ''' never empty in any language.
    ''' </summary>
    Private Sub Map_Str(ByRef sID As safStrings, ByRef s_Eng As String, ByRef s_Est As String, Optional ByRef s_Rus As String = "")
        strArray(sID, SAFLanguageEnum.saflngENG) = s_Eng
        strArray(sID, SAFLanguageEnum.saflngEST) = If(Len(s_Est) > 0, s_Est, s_Eng)
        strArray(sID, SAFLanguageEnum.saflngRUS) = If(Len(s_Rus) > 0, s_Rus, s_Eng)
    End Sub

End Module
