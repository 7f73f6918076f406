' Exports the latest report year's financial-report data as an XBRL instance. It first rebuilds
' the scratch table tmp_XBRL from the report tables with SQL, prunes zero and empty facts, and
' gives each fact a context id. It then writes contexts, one currency unit and the facts to an
' .xbrl file and validates it. When AllRoles.xsd sits beside the application, it also writes a
' trimmed copy of that schema and a notes XML, and zips all three. ExportData drives the steps in
' a fixed order: CreateXBRLExportTable, then InsertDataIntoTable, then the notes, then
' EnumerateContexts, because each later step reads tmp_XBRL columns filled by an earlier one. The
' DOM helpers write into whatever domOB and NSM currently hold, so both must be reset together for
' every new document; Option Compare Text makes the file's string = and <> tests case-insensitive.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports System.Xml
Imports System.Xml.Schema
Imports System.IO
Imports Mellaria.SAF.VB6Helper.VB6Helper
Imports Mellaria.SAF.ServFunctions
Imports Ionic.Zip

'''<summary>
'''Draft XBRL export
'''</summary>
Public Class FPExp
    Implements ISAFImportExportNET

    ''' <summary>
    ''' Host callback for progress notifications and message boxes, set through the Callback
    ''' property; InsertDataIntoTable and EnumerateContexts call it without a null check, so it must
    ''' be set before ExportData runs.
    ''' </summary>
    Private mCallback As ISAFCallback
    ''' <summary>
    ''' Parameter bag exposed as Properties; the constructor creates it and stores the FileMask
    ''' entry in it.
    ''' </summary>
    Private mProperties As ISAFParams

    ''' <summary>
    ''' Taken from the calling object at the start of ExportData; every SQL statement, recordset and
    ''' option lookup in this class goes through it.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' The document currently being built; in package mode it holds in turn the trimmed schema, the
    ''' notes XML and the instance, and AddDOMAttribute, AddDOMElement, StartDOMElement and
    ''' EndDOMElement always create nodes in whichever document it holds at that moment.
    ''' </summary>
    Private domOB As XmlDocument
    ''' <summary>
    ''' Root element of the current document; the row-writing loops and the helpers append children
    ''' under it.
    ''' </summary>
    Private domXBRL As XmlElement

    Private mSAFObj As ISAFObject

    Private mRowCount As Integer

    ''' <summary>
    ''' Prefix-to-namespace table bound to domOB's NameTable; the helpers resolve every prefix
    ''' through it, so it is rebuilt each time domOB is replaced.
    ''' </summary>
    Private NSM As XmlNamespaceManager

    Private mOwnerCode As String
    Private mOwnerName As String
    ''' <summary>
    ''' Owner's registration number, trimmed, written as the entity identifier of every context;
    ''' ExportData rejects values longer than 15 characters.
    ''' </summary>
    Private mOwnerRegNo As String
    Private mOwnerTaxOfficeCode As String
    ''' <summary>
    ''' Message shown when the export ends; an empty string at ExitExport means success. ExportData
    ''' sets it to a generic error text first, so an unexpected runtime error still produces a
    ''' message, and clears it only after the last step succeeds.
    ''' </summary>
    Private mErrText As String

    ''' <summary>
    ''' Highest reportyear in fpreport; every insert in InsertDataIntoTable keeps only rows of this
    ''' year.
    ''' </summary>
    Private mMaxYear As Integer

    ''' <summary>
    ''' End dates of the periods coded as current and previous year; the dimensional notes map a
    ''' row's end date to PeriodNdx 0 or 1 by comparing with these.
    ''' </summary>
    Private mCurrentPeriodEnd As Date
    Private mPrevPeriodEnd As Date

    ''' <summary>
    ''' Declared WithEvents so mZip_ZipError receives the archive's error events while Save runs.
    ''' </summary>
    Dim WithEvents mZip As ZipFile
    ''' <summary>
    ''' Text of the last zip error reported by mZip_ZipError; cleared before each archive is built
    ''' and checked after Save.
    ''' </summary>
    Dim g_ZipError As String
    ''' <summary>
    ''' Schema validation messages collected by ValidationEventHandler; any text here after the read
    ''' loop aborts the export.
    ''' </summary>
    Private xmlValidationErrors As String

    ''' <summary>
    ''' Creates the parameter bag and stores the localized file mask under FileMask, so the host can
    ''' read it through Properties right after construction.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        'Required by Fixed Platform
        mProperties = CreateParams()
        ParamsValue(mProperties, New String() {"FileMask"}) = SStr(safStrings.strFileMask, "", "")

    End Sub
    ''' <summary>
    ''' Runs the initializer so mProperties is never Nothing once the object exists.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Terminate_Renamed()
        'Required by Fixed Platform
        mProperties = Nothing
    End Sub

    ''' <summary>
    ''' Write-only: the host hands in its callback here and the class never reads it back through
    ''' this property.
    ''' </summary>
    Private WriteOnly Property mCallback_Renamed() As ISAFCallback Implements ISAFImportExportNET.Callback
        Set(ByVal value As ISAFCallback)
            mCallback = value
        End Set
    End Property
    ''' <summary>
    ''' Lets the host replace or read the parameter bag created in the constructor.
    ''' </summary>
    Private Property mProperties_Renamed() As ISAFParams Implements ISAFImportExportNET.Properties
        Set(ByVal value As ISAFParams)
            mProperties = value
        End Set
        Get
            mProperties_Renamed = mProperties
        End Get
    End Property
    ''' <summary>
    ''' Always returns True without showing options; both SAFObject and Selection are ignored.
    ''' </summary>
    Private Function ISAFImportExportNET_SetOptions(ByVal SAFObject As ISAFObject, ByVal Selection As Object) As Boolean Implements ISAFImportExportNET.SetOptions
        ISAFImportExportNET_SetOptions = True
    End Function
    ''' <summary>
    ''' ISAFImportExportNET interface implementation
    ''' </summary>
    ''' <param name="SAFObject">Calling object</param>
    ''' <param name="Selection">Not used for XBRL</param>
    ''' <param name="FileName">File name to export data to</param>
    ''' <returns>Not used for XBRL</returns>

    Private Function ISAFImportExportNET_ExportData(SAFObject As ISAFObject, _
                                Selection As Object, _
                                FileName As String) As Object Implements ISAFImportExportNET.ExportData
        ' ExportData runs the whole export. It resolves the output names, optionally trims the
        ' schema and writes notes, fills and prunes tmp_XBRL, numbers contexts, writes and
        ' validates the instance, and in package mode zips the files. Results reach the user only
        ' through mCallback messages. Early exits to ExitSuccess show nothing more, while paths
        ' through ErrHandler show mErrText.
        Dim SkipMessages As Boolean

        Dim i As Integer
        Dim row As XmlNode
        Dim AnnotationElementns As XmlNode
        Dim rNd As XmlNode

        ' tmpstr1 is reused for SQL text, codes and href fragments. tmpstr2 keeps the schema file
        ' name without its folder and is later used as the instance's schemaRef href.
        Dim tmpstr1, tmpstr2 As String
        Dim CompanyTypeID As Integer
        ' True when the company type code is AS or SE, or when no company type is configured. It
        ' picks which pair of role codes the profit decision and proposal options add below.
        Dim AorS As Boolean
        Dim tmpSF As ISAFObject

        Dim objXBRL As XmlElement = Nothing
        Dim objNote As XmlElement = Nothing
        ' Key of the previous notes row; when it matches the current row, the tuple row counter
        ' goes up, otherwise it restarts at 1.
        Dim oldCategory As String

        oldCategory = ""
        ' Set only when AllRoles.xsd exists in the application folder. It switches on schema
        ' trimming, the notes XML, a relative schemaRef, schema validation and zipping.
        Dim UseSchemaRefernce As Boolean

        Dim reader As XmlReader
        Dim sValue, sHelp As String
        ' Maps a role code such as 703030 to the role URI written as RoleUri in the notes. It is
        ' filled from the schema's presentation hrefs and stays Nothing outside package mode.
        Dim DC As Dictionary(Of String, String) = Nothing

        ' Every runtime error from here jumps to ErrHandler, which goes straight to ExitExport,
        ' where Err.Description is appended to mErrText.
        On Error GoTo ErrHandler
        mErrText = SStr(safStrings.str_ExpDataError)
        Me.mSAFConnect = SAFObject.SAFConnect

        On Error GoTo ErrHandler
        ' Company type is read for user 0 with default 0; zero means no type is set, and that case
        ' is treated the same as AS/SE below.
        CompanyTypeID = mSAFConnect.GetUserOption(0, "FRDescription", "FRCompanyType", 0, False)

        Dim ProfitAllocationDecision As String

        ProfitAllocationDecision = mSAFConnect.GetUserOption(mSAFConnect.UserID, "FPReport", "ProfitLossSharingDecision", "", False) 'kas dividente maksmise otsus käib 2016 majandusaasta aruande peale 
        Dim ProfitLossAllocationProposal As String 'kas 2016 majandusaasta aruande puhaskasumi kinnitamise ettepanek
        ' Like the profit decision above, only the values Profit and Loss have an effect; an empty
        ' or other value adds no role.
        ProfitLossAllocationProposal = mSAFConnect.GetUserOption(mSAFConnect.UserID, "FPReport", "ProfitLossAllocationProposal", "", False)


        ' Looks up the type's code by id. Because of Option Compare Text, a code stored as "as"
        ' also counts as AS.
        If CompanyTypeID <> 0 Then
            Dim rstAOrS As ISAFObject = mSAFConnect.Parent.InitObject("select code from frcompanytype where id=" & CompanyTypeID, "", "", "", SAFRecordSetType.safReadOnly)

            tmpstr1 = rstAOrS("code")
            If tmpstr1 = "AS" Or tmpstr1 = "SE" Then
                AorS = True
            End If
        Else
            AorS = True
        End If

        Dim tmpXBRLInstanceName As String
        Dim tmpXBRLSchName As String
        Dim tmpXBRLxmlName As String
        ' The output is always named with .zip, and the three working files share its base name.
        ' For example, C:\out\report gives C:\out\report.zip, plus report.xbrl, report.xsd and
        ' report.xml in the same folder. The check is case-insensitive, so ".ZIP" is kept as
        ' given.
        If Right(FileName, 4) = ".zip" Then
            tmpXBRLInstanceName = Left(FileName, Len(FileName) - 4) & ".xbrl"
        Else
            FileName = FileName & ".zip"
            tmpXBRLInstanceName = Left(FileName, Len(FileName) - 4) & ".xbrl"
        End If
        tmpXBRLSchName = Left(FileName, Len(FileName) - 4) & ".xsd"
        tmpXBRLxmlName = Left(FileName, Len(FileName) - 4) & ".xml"

        If File.Exists(FileName) Then
            ' Answering No ends the export silently. The check uses the name with ".zip" appended.
            If mCallback.MsgBox(0, SStr(safStrings.str_OverwriteFile, FileName), MsgBoxStyleEnum.vbYesNo Or MsgBoxStyleEnum.vbQuestion, "", "", 0) = SAFMsgBoxResult.safNo Then GoTo ExitSuccess
        End If

        ' Drops everything up to the last backslash: C:\out\report.xsd becomes report.xsd. With no
        ' backslash, InStrRev returns 0 and the whole name is kept.
        tmpstr2 = Right(tmpXBRLSchName, Len(tmpXBRLSchName) - (InStrRev(tmpXBRLSchName, "\", , CompareMethod.Text)))

        ' Package mode: the full role schema shipped with the application is loaded and cut down
        ' to the roles that included report descriptions actually use.
        If File.Exists(My.Application.Info.DirectoryPath & "\AllRoles.xsd") Then
            UseSchemaRefernce = True
            domOB = New XmlDocument
            domOB.Load(My.Application.Info.DirectoryPath & "\AllRoles.xsd")
            ' Lists the distinct role codes of report descriptions marked as included; these codes
            ' decide which linkbase references and imports survive in the trimmed schema.
            tmpstr1 = "select distinct fr.code from fpreport f inner join frdescription fd on fd.id=f.idfrdescription inner join frrole fr on fr.id=fd.idfrrole where fd.include<>0"

            tmpSF = mSAFConnect.Parent.InitObject(tmpstr1, "", "", "", SAFRecordSetType.safReadOnly)


            Dim hsRoles As HashSet(Of String)
            Dim hsHCRoles As HashSet(Of String)


            ' With no included roles there is nothing to export, so the NoData text becomes the
            ' error message; this check runs only in package mode.
            If tmpSF.Count > 0 Then
                With tmpSF
                    hsRoles = New HashSet(Of String)
                    hsHCRoles = New HashSet(Of String)
                    DC = New Dictionary(Of String, String)
                    .FirstRec()
                    ' Errors in the collection loop and role additions are ignored until On Error
                    ' GoTo ErrHandler is restored after the With block. HashSet.Add itself just
                    ' returns False on a duplicate code.
                    On Error Resume Next
                    Do While Not .EOF
                        hsRoles.Add(.Field("code"))
                        ' The first three characters are the role group, used to decide which role
                        ' imports to keep; for example, 703030 gives group 703.
                        hsHCRoles.Add(Left(.Field("code"), 3))
                        .NextRec()
                    Loop

                    ' Adds one extra role and its group according to the decision. For example,
                    ' with AorS True and the value Profit, role 703030 and group 703 are added;
                    ' with AorS False and Loss, role 703020 is added.
                    If ProfitAllocationDecision <> "" Then
                        If AorS Then
                            If ProfitAllocationDecision = "Profit" Then
                                hsRoles.Add("703030")
                                hsHCRoles.Add("703")
                            ElseIf ProfitAllocationDecision = "Loss" Then
                                hsRoles.Add("703040")
                                hsHCRoles.Add("703")
                            End If
                        Else
                            If ProfitAllocationDecision = "Profit" Then
                                hsRoles.Add("703010")
                                hsHCRoles.Add("703")
                            ElseIf ProfitAllocationDecision = "Loss" Then
                                hsRoles.Add("703020")
                                hsHCRoles.Add("703")
                            End If
                        End If
                    End If


                    ' Same scheme for the allocation proposal, using the 702 group: 702030/702040
                    ' when AorS is True, 702010/702020 otherwise.
                    If ProfitLossAllocationProposal <> "" Then
                        If AorS Then
                            If ProfitLossAllocationProposal = "Profit" Then
                                hsRoles.Add("702030")
                                hsHCRoles.Add("702")
                            ElseIf ProfitLossAllocationProposal = "Loss" Then
                                hsRoles.Add("702040")
                                hsHCRoles.Add("702")
                            End If
                        Else
                            If ProfitLossAllocationProposal = "Profit" Then
                                hsRoles.Add("702010")
                                hsHCRoles.Add("702")
                            ElseIf ProfitLossAllocationProposal = "Loss" Then
                                hsRoles.Add("702020")
                                hsHCRoles.Add("702")
                            End If
                        End If
                    End If


                End With
            Else
                ' Jumps to ErrHandler with the NoData text, so the user sees that message and no
                ' files are written.
                mErrText = SStr(safStrings.str_NoData)
                GoTo ErrHandler
            End If
            ' From here on, a missing attribute or an unexpected node shape raises an error that
            ' ends the export through ErrHandler.
            On Error GoTo ErrHandler
            Dim DocElement As XmlElement = domOB.DocumentElement
            Dim OrphanedElements As New HashSet(Of XmlNode)
            ' Only two kinds of top-level schema children are examined: annotation elements
            ' holding linkbase references, and Import elements bringing in role schemas; all other
            ' children stay untouched.
            For Each row In DocElement.ChildNodes
                If row.LocalName = "annotation" Then
                    ' The annotation's first child is taken as the container of the reference
                    ' nodes. Each reference must carry xlink:href; otherwise GetNamedItem returns
                    ' Nothing and reading .Value raises an error.
                    AnnotationElementns = row.FirstChild
                    For Each rNd In AnnotationElementns.ChildNodes

                        tmpstr1 = rNd.Attributes.GetNamedItem("xlink:href").Value
                        sValue = tmpstr1
                        ' Keeps the text after the last hyphen, so an href ending in -703030.xml
                        ' gives 703030.xml, and removing .xml below leaves the role code 703030.
                        ' Language and reference linkbases ending in -en.xml, -et.xml or
                        ' -reference.xml are always kept.
                        tmpstr1 = Right(tmpstr1, Len(tmpstr1) - InStrRev(tmpstr1, "-", , CompareMethod.Text))
                        If tmpstr1 = "en.xml" Or tmpstr1 = "et.xml" Or tmpstr1 = "reference.xml" Then
                        Else
                            tmpstr1 = Replace(tmpstr1, ".xml", "", , , CompareMethod.Text)
                            ' Nodes are only collected here and removed after the loop, because
                            ' removing a child while its parent's ChildNodes is being enumerated
                            ' would disturb the enumeration.
                            If Not hsRoles.Contains(tmpstr1) Then
                                OrphanedElements.Add(rNd)
                            Else
                                ' Only presentation links (paths containing /pre_) give a role
                                ' URI. The /pre_ part, the /role-NNN000/ folder of the role's
                                ' group and the .xml ending are removed, and the rest is prefixed
                                ' with the role namespace base. For role 703030, the folder
                                ' removed is /role-703000/.
                                If InStr(sValue, "/pre_", CompareMethod.Text) > 0 Then
                                    sValue = Replace(sValue, "/pre_", "/", , , CompareMethod.Text)
                                    sValue = Replace(sValue, "/role-" & Left(tmpstr1, 3) & "000/", "/", , , CompareMethod.Text)
                                    sValue = Replace(sValue, ".xml", "", , , CompareMethod.Text)
                                    sValue = "http://xbrl.eesti.ee/role/" & sValue
                                    ' If several presentation hrefs give the same role code, the
                                    ' first one seen supplies the URI.
                                    If Not DC.ContainsKey(tmpstr1) Then
                                        DC.Add(tmpstr1, sValue)
                                    End If
                                End If
                            End If
                        End If
                    Next
                ElseIf row.LocalName = "Import" Then
                    ' For imports whose namespace contains "role", the text after the last hyphen
                    ' is cut to three characters; a namespace ending in -702000 gives group 702.
                    ' The import is dropped when no used role belongs to that group.
                    tmpstr1 = row.Attributes.GetNamedItem("namespace").Value
                    If InStr(1, tmpstr1, "role", CompareMethod.Text) > 0 Then
                        tmpstr1 = Right(tmpstr1, Len(tmpstr1) - InStrRev(tmpstr1, "-", , CompareMethod.Text))
                        tmpstr1 = Left(tmpstr1, 3)
                        If Not hsHCRoles.Contains(tmpstr1) Then
                            OrphanedElements.Add(row)
                        End If
                    End If
                End If
            Next
            ' Deferred removal of every reference and import collected above.
            For Each rNd In OrphanedElements
                rNd.ParentNode.RemoveChild(rNd)
            Next
            ' Any earlier schema with the same base name is replaced; the saved file is both
            ' zipped and used to validate the instance later.
            If File.Exists(tmpXBRLSchName) Then
                File.Delete(tmpXBRLSchName)
            End If

            domOB.Save(tmpXBRLSchName)

            ' These references are dropped so later code cannot touch the schema document by
            ' mistake; domOB is created anew below.
            domOB = Nothing
            row = Nothing
            AnnotationElementns = Nothing
            rNd = Nothing
            objNote = Nothing
            DocElement = Nothing
            hsRoles = Nothing
            hsHCRoles = Nothing
        End If

        ' Drops and recreates tmp_XBRL; errors inside it are ignored, so a failed create only
        ' shows up when InsertDataIntoTable fails.
        CreateXBRLExportTable()


        ' InsertDataIntoTable has already shown its own SQL error message when it returns False,
        ' so this jump skips the final message.
        If Not InsertDataIntoTable() Then
            GoTo ExitSuccess
        End If

        ' The notes XML lists text values taken from tmp_XBRL.lisanr, with the role URI, period
        ' index and element or tuple position of each.
        If UseSchemaRefernce Then
            domOB = New XmlDocument
            ' Keeps the newline and tab text nodes the helpers insert, so the saved file is
            ' indented exactly as built.
            domOB.PreserveWhitespace = True
            Dim xDec As XmlNode = domOB.CreateProcessingInstruction("xml", "version='1.0' encoding='UTF-8'")
            domOB.AppendChild(xDec)
            xDec = Nothing
            domOB.AppendChild(domOB.CreateWhitespace(vbNewLine))

            ' New namespace table for this document; the rikxbrl prefix has to be registered
            ' before the helpers can resolve it.
            NSM = New XmlNamespaceManager(domOB.NameTable)
            NSM.AddNamespace("rikxbrl", "http://xbrl.rik.ee/instancenotes/")

            domXBRL = domOB.CreateElement("rikxbrl", "InstanceNotes", NSM.LookupNamespace("rikxbrl"))
            domOB.AppendChild(domXBRL)
            ' Declares the prefix on the root element: NSM maps the prefix xmlns to the reserved
            ' namespace-declaration namespace, so the attribute becomes a proper xmlns:rikxbrl
            ' declaration.
            AddDOMAttribute(domXBRL, "xmlns", "rikxbrl", "http://xbrl.rik.ee/instancenotes/")

            'Non financial data - before contexts. 

            'Simple data first
            tmpstr1 = "select distinct r.code,0 as periodndx, x.tag as elementname,'' as tuplename, '' as tuplerow,'' as hcname, x.lisanr as value " _
                & "from tmp_XBRL x " _
                & "inner join FRDescription d on d.CODE=x.code " _
                & "inner join FRRole r on r.ID=d.IDFRROLE " _
                & "where x.lisanr<>'' and ISNULL(x.tuplename,'')='' and x.hypercube is null and x.explicitmember is null and x.abstract is null"
            ' Simple notes are rows with lisanr text and no tuple, hypercube, dimension or
            ' abstract. Each becomes one NoteInfo with PeriodNdx 0.
            tmpSF = mSAFConnect.Parent.InitObject(tmpstr1, "", "", "", SAFRecordSetType.safForwardOnly)

            Do While Not tmpSF.EOF
                StartDOMElement(objNote, domXBRL, "rikxbrl", "NoteInfo", 1)
                ' DC(code) raises an error when the role had no presentation href in the schema,
                ' which ends the export through ErrHandler.
                AddDOMElement(objNote, "rikxbrl", "RoleUri", DC(tmpSF("code")), 2)
                AddDOMElement(objNote, "rikxbrl", "PeriodNdx", 0, 2)
                ' The et-gaap: prefix is removed without regard to case, so the notes carry bare
                ' element names.
                AddDOMElement(objNote, "rikxbrl", "ElementName", Replace(tmpSF("ElementName"), "et-gaap:", "", , , CompareMethod.Text), 2)
                AddDOMElement(objNote, "rikxbrl", "Value", tmpSF("Value"), 2)
                EndDOMElement(objNote, 1)
                tmpSF.NextRec()
            Loop

            tmpstr1 = "select distinct r.code,0 as periodndx, '' as elementname,x.tuplename as tuplename, x.lisareaid as tuplerow,'' as hcname, x.lisanr as value " _
                & "from tmp_XBRL x " _
                & "inner join FRDescription d on d.CODE=x.code " _
                & "inner join FRRole r on r.ID=d.IDFRROLE " _
                & "where x.lisanr<>'' and ISNULL(x.tuplename,'')<>'' and x.hypercube is null and x.explicitmember is null and x.abstract is null order by tuplename,tuplerow"
            ' Tuple notes are ordered by tuple name and row, so rows of one tuple arrive together
            ' and can be numbered in sequence.
            tmpSF = mSAFConnect.Parent.InitObject(tmpstr1, "", "", "", SAFRecordSetType.safForwardOnly)
            i = 0

            Do While Not tmpSF.EOF
                ' Numbering restarts for each tuple name. For example, rows of tuples A, A, B get
                ' TupleRow 1, 2, 1; it is the position within the tuple, not lisareaid, that is
                ' written.
                If oldCategory = CStr(tmpSF("TupleName")) Then i = i + 1 Else i = 1

                oldCategory = tmpSF("Tuplename")
                StartDOMElement(objNote, domXBRL, "rikxbrl", "NoteInfo", 1)
                AddDOMElement(objNote, "rikxbrl", "RoleUri", DC(tmpSF("code")), 2)
                AddDOMElement(objNote, "rikxbrl", "PeriodNdx", 0, 2)
                AddDOMElement(objNote, "rikxbrl", "TupleName", Replace(tmpSF("TupleName"), "et-gaap:", "", , , CompareMethod.Text), 2)
                AddDOMElement(objNote, "rikxbrl", "TupleRow", CStr(i), 2)
                AddDOMElement(objNote, "rikxbrl", "Value", tmpSF("Value"), 2)
                EndDOMElement(objNote, 1)
                tmpSF.NextRec()
            Loop

            'Try getting current periodend and prev periodend
            tmpSF = mSAFConnect.Parent.InitObject("select enddate from frtaxonomyperiod where code='Jooksev aasta'", "", "", "", SAFRecordSetType.safReadOnly)
            ' The two period end dates are read once here and used by the dimensional notes loop
            ' to choose PeriodNdx.
            mCurrentPeriodEnd = tmpSF("enddate")
            tmpSF = mSAFConnect.Parent.InitObject("select enddate from frtaxonomyperiod where code='Eelmine aasta'", "", "", "", SAFRecordSetType.safReadOnly)
            mPrevPeriodEnd = tmpSF("enddate")

            oldCategory = ""
            i = 0

            'OK, data here is dealt with in columns so there's an issue with sorting by ordinal
            tmpstr1 = "select distinct r.code,enddate as periodndx, x.tag as elementname,'' as tuplename, x.lisareaid as tuplerow,x.hcname as hcname, x.lisanr as [value] " _
                & "from tmp_XBRL x " _
                & "inner join FRDescription d on d.CODE=x.code " _
                & "inner join FRRole r on r.ID=d.IDFRROLE " _
                & "where x.lisanr<>'' and isnull(x.tuplename,'')='' and x.explicitmember is not null and x.abstract is not null order by x.tag, x.lisareaid"


            ' Dimensional notes: rows with an explicit member and an abstract. The periodndx
            ' column carries the row's end date, which is translated to an index below.
            tmpSF = mSAFConnect.Parent.InitObject(tmpstr1, "", "", "", SAFRecordSetType.safForwardOnly)

            Do While Not tmpSF.EOF
                ' The counter goes up only while the element name stays the same and the row has a
                ' TupleRow value. For example, element X with lisareaid 5 and 7 gives 1 and 2, and
                ' the next element Y starts again at 1.
                If oldCategory = CStr(tmpSF("ElementName")) AndAlso CStr(tmpSF("TupleRow")) <> "" Then i = i + 1 Else i = 1

                oldCategory = tmpSF("ElementName")
                StartDOMElement(objNote, domXBRL, "rikxbrl", "NoteInfo", 1)
                AddDOMElement(objNote, "rikxbrl", "RoleUri", DC(tmpSF("code")), 2)
                ' An end date equal to the current period end gives 0, one equal to the previous
                ' period end gives 1, and any other date gives 2.
                If CDate(tmpSF("periodndx")) = mCurrentPeriodEnd Then
                    AddDOMElement(objNote, "rikxbrl", "PeriodNdx", 0, 2)
                ElseIf CDate(tmpSF("periodndx")) = mPrevPeriodEnd Then
                    AddDOMElement(objNote, "rikxbrl", "PeriodNdx", 1, 2)
                Else
                    AddDOMElement(objNote, "rikxbrl", "PeriodNdx", 2, 2)
                End If
                AddDOMElement(objNote, "rikxbrl", "ElementName", Replace(tmpSF("ElementName"), "et-gaap:", "", , , CompareMethod.Text), 2)
                ' TupleRow is written only for rows whose lisareaid is not 0, so plain dimensional
                ' values carry just the element, HCName and value.
                If CInt(tmpSF("TupleRow")) <> 0 Then AddDOMElement(objNote, "rikxbrl", "TupleRow", CStr(i), 2)
                AddDOMElement(objNote, "rikxbrl", "HCName", tmpSF("HCName"), 2)

                AddDOMElement(objNote, "rikxbrl", "Value", tmpSF("Value"), 2)
                EndDOMElement(objNote, 1)
                tmpSF.NextRec()
            Loop
            ' Puts the closing root tag on its own line, since EndDOMElement was never called on
            ' the root.
            domXBRL.AppendChild(domOB.CreateTextNode(vbNewLine))
            If File.Exists(tmpXBRLxmlName) Then
                File.Delete(tmpXBRLxmlName)
            End If
            ' Saves the notes next to the other working files; it is zipped and deleted along with
            ' them.
            domOB.Save(tmpXBRLxmlName)

            domOB = Nothing
            domXBRL = Nothing
            objNote = Nothing


        End If

        ' Fills tmp_XBRL.context. When it returns False it has already shown an SQL error, and the
        ' export stops here.
        If Not EnumerateContexts() Then
            GoTo ExitSuccess
        End If

        If Not mCallback Is Nothing Then mCallback.Notify(123, enuSAFNotifies.safNotifyForward, "", 1)

        Dim lOwner As Integer
        ' Owner company id from the global options; 0 means no owner is configured, and the
        ' owner-data error is appended to the generic message.
        lOwner = mSAFConnect.GetOption(0, "Owner", "GRCompany", 0, False)
        If lOwner = 0 Then
            mErrText = mErrText & vbNewLine & SStr(safStrings.str_ErrOwnerData)
            GoTo ErrHandler
        End If


        ' Reads the owner's registration number; a missing company row aborts with the owner-data
        ' error alone.
        Dim tmpRst As ISAFObject = mSAFConnect.Parent.InitObject("SELECT C.RegNo FROM GRCompany C  WHERE C.ID=" & lOwner, "", "", "", SAFRecordSetType.safReadOnly)
        If tmpRst.EOF Then
            mErrText = SStr(safStrings.str_ErrOwnerData)
            GoTo ErrHandler
        Else
            mOwnerRegNo = Trim(tmpRst("RegNo"))
        End If
        tmpRst = Nothing


        ' Registration numbers longer than 15 characters are refused before any instance file is
        ' written, and the number is shown in the message.
        If Len(mOwnerRegNo) > 15 Then
            mErrText = Trim(mOwnerRegNo) & " - " & SStr(safStrings.str_ErrLenCompanyRefNo)
            GoTo ErrHandler
        End If


        'Time to write the file
        domOB = New XmlDocument
        ' Whitespace text nodes added by the helpers are kept so the instance is saved indented.
        domOB.PreserveWhitespace = True
        Dim xDec1 As XmlNode = domOB.CreateProcessingInstruction("xml", "version='1.0' encoding='UTF-8'")
        domOB.AppendChild(xDec1)
        domOB.AppendChild(domOB.CreateWhitespace(vbNewLine))
        xDec1 = Nothing

        ' Every prefix used by the instance is registered here so the helpers can resolve it. The
        ' same URIs are declared on the root below, because registering a prefix in NSM does not
        ' write a declaration into the document.
        NSM = New XmlNamespaceManager(domOB.NameTable)
        NSM.AddNamespace("iso4217", "http://www.xbrl.org/2003/iso4217")
        NSM.AddNamespace("et-gaap", "http://xbrl.eesti.ee/taxonomy/et-gaap_2018-01-01/")
        NSM.AddNamespace("xlink", "http://www.w3.org/1999/xlink")
        NSM.AddNamespace("link", "http://www.xbrl.org/2003/linkbase")
        NSM.AddNamespace("xbrli", "http://www.xbrl.org/2003/instance")
        NSM.AddNamespace("xbrldi", "http://xbrl.org/2006/xbrldi")

        domXBRL = domOB.CreateElement("xbrli", "xbrl", NSM.LookupNamespace("xbrli"))
        domOB.AppendChild(domXBRL)
        AddDOMAttribute(domXBRL, "xmlns", "iso4217", "http://www.xbrl.org/2003/iso4217")
        AddDOMAttribute(domXBRL, "xmlns", "et-gaap", "http://xbrl.eesti.ee/taxonomy/et-gaap_2018-01-01/")
        AddDOMAttribute(domXBRL, "xmlns", "xlink", "http://www.w3.org/1999/xlink")
        AddDOMAttribute(domXBRL, "xmlns", "link", "http://www.xbrl.org/2003/linkbase")
        AddDOMAttribute(domXBRL, "xmlns", "xbrli", "http://www.xbrl.org/2003/instance")
        AddDOMAttribute(domXBRL, "xmlns", "xbrldi", "http://xbrl.org/2006/xbrldi")
        domXBRL.AppendChild(domOB.CreateTextNode(vbNewLine))

        ' In package mode the href is the bare schema file name, which resolves to the trimmed
        ' schema that sits next to the instance in the zip; otherwise it points to the published
        ' core taxonomy schema.
        objXBRL = domOB.CreateElement("link", "schemaRef", NSM.LookupNamespace("link"))
        AddDOMAttribute(objXBRL, "xlink", "type", "simple")
        If UseSchemaRefernce Then

            AddDOMAttribute(objXBRL, "xlink", "href", tmpstr2)
        Else
            AddDOMAttribute(objXBRL, "xlink", "href", "http://xbrl.eesti.ee/taxonomy/et-gaap_2018-01-01/et-gaap-cor_2018-01-01.xsd")
        End If

        domXBRL.AppendChild(objXBRL)
        objXBRL = Nothing

        ' One xbrli:context is written per distinct combination of period, dimension columns and
        ' context id in tmp_XBRL. Rows that share an id yield one context each, because the
        ' distinct set includes the id.
        tmpstr1 = "select distinct abstract,begindate,enddate,periodtype,explicitmember,typedmember,hypercube,hypercubename,context from tmp_xbrl"
        tmpSF = mSAFConnect.Parent.InitObject(tmpstr1, "", "", "", SAFRecordSetType.safForwardOnly)
        tmpSF.FirstRec()

        Do While Not tmpSF.EOF
            StartDOMElement(objXBRL, domXBRL, "xbrli", "context", 1)
            AddDOMAttribute(objXBRL, "", "id", tmpSF("context"))
            StartDOMElement(objNote, objXBRL, "xbrli", "entity", 2)
            Dim objIdentifier As XmlElement
            objIdentifier = AddDOMElement(objNote, "xbrli", "identifier", mOwnerRegNo, 3)
            AddDOMAttribute(objIdentifier, "", "scheme", "http://xbrl.eesti.ee/estonian_commercial_register")
            EndDOMElement(objNote, 2)
            StartDOMElement(objNote, objXBRL, "xbrli", "period", 2)
            If CStr(tmpSF("periodtype")) = "I" Then
                AddDOMElement(objNote, "xbrli", "instant", Vb6Format(tmpSF("enddate"), "YYYY-MM-DD"), 3)
            Else
                AddDOMElement(objNote, "xbrli", "startDate", Vb6Format(tmpSF("begindate"), "YYYY-MM-DD"), 3)
                AddDOMElement(objNote, "xbrli", "endDate", Vb6Format(tmpSF("enddate"), "YYYY-MM-DD"), 3)
            End If
            EndDOMElement(objNote, 2)

            ' Ids from EnumerateContexts starting with H (HE and HT) get a scenario. Its explicit
            ' member text is the abstract, and its dimension attribute is explicitmember.
            If Left(tmpSF("context"), 1) = "H" Then

                StartDOMElement(objNote, objXBRL, "xbrli", "scenario", 2)
                Dim objExplMemb As XmlElement
                objExplMemb = AddDOMElement(objNote, "xbrldi", "explicitMember", tmpSF("abstract"), 3)
                AddDOMAttribute(objExplMemb, "", "dimension", tmpSF("explicitmember"))
                ' Only HT contexts add a typed member: its dimension is typedmember, and its
                ' single child element is named by the hypercube column and holds hypercubename as
                ' text.
                If Mid(tmpSF("context"), 2, 1) = "T" Then
                    StartDOMElement(objExplMemb, objNote, "xbrldi", "typedMember", 3)
                    AddDOMAttribute(objExplMemb, "", "dimension", tmpSF("typedmember"))
                    ' The prefix is passed empty, so a hypercube value of the form prefix:name is
                    ' split at the colon by AddDOMElement and the element is created in that
                    ' prefix's namespace.
                    AddDOMElement(objExplMemb, "", tmpSF("hypercube"), tmpSF("hypercubename"), 4)
                    EndDOMElement(objExplMemb, 3)

                End If
                EndDOMElement(objNote, 2)
            End If
            EndDOMElement(objXBRL, 1)

            tmpSF.NextRec()
        Loop
        ' Every monetary fact below refers to this unit through unitRef valuuta, so the id and the
        ' facts' unitRef must stay equal.
        StartDOMElement(objXBRL, domXBRL, "xbrli", "unit", 1)
        AddDOMAttribute(objXBRL, "", "id", "valuuta")
        AddDOMElement(objXBRL, "xbrli", "measure", "iso4217:EUR", 2)
        EndDOMElement(objXBRL, 1)


        'Non-tuple data
        tmpstr1 = "select count(*) as count from tmp_xbrl"
        tmpSF = mSAFConnect.Parent.InitObject(tmpstr1, "", "", "", SAFRecordSetType.safForwardOnly)
        mCallback.Notify(1, enuSAFNotifies.safNotifyForward, SStr(safStrings.str_ExportingData), 1)
        ' The progress maximum is the row count of tmp_XBRL plus one; each written fact advances
        ' it by one step.
        mCallback.Notify(1, enuSAFNotifies.safNotifyMax, SStr(safStrings.str_ExportingData), CInt(tmpSF("count")) + 1)
        'Get non-numeric data into file
        Dim tmpsf2 As ISAFObject

        'Both tuples and regular text values can be non-numeric. 'Tuple processing now done as code does not actually care whether its tuple or not. 
        tmpstr1 = "select distinct lisareaid from tmp_xbrl where lisareaid<>0 " _
            & "and isnull(tuplename,'')<>'et-gaap:TotalSharesOfSubsidiariesTuple'" _
            & "and isnull(tuplename,'')<>'et-gaap:TotalSharesOfAssociatesTuple' and isnull(tuplename,'')<>''"


        ' Tuple facts: each distinct non-zero lisareaid becomes one tuple element wrapping its
        ' rows. The two share tuples are excluded here and written as flat facts further down.
        tmpsf2 = mSAFConnect.Parent.InitObject(tmpstr1, "", "", "", SAFRecordSetType.safForwardOnly)
        If tmpsf2.Count > 0 Then

            With tmpsf2
                .FirstRec()
                Do While Not .EOF
                    tmpstr1 = "select * from tmp_xbrl where lisareaid=" & CStr(tmpsf2("lisareaid"))
                    tmpSF = mSAFConnect.Parent.InitObject(tmpstr1, "", "", "", SAFRecordSetType.safReadOnly)

                    tmpSF.FirstRec()
                    ' The wrapper element takes its name from the first row of the lisareaid, so
                    ' all rows of one lisareaid are expected to carry the same tuple name.
                    StartDOMElement(objXBRL, domXBRL, "", tmpSF("tuplename"), 1)
                    Do While Not tmpSF.EOF
                        mCallback.Notify(1, enuSAFNotifies.safNotifyStep, "", Nothing)
                        ' The fact element is named by the row's tag, which splits into prefix and
                        ' local name at the colon; the value becomes its text, and an empty value
                        ' leaves the element empty.
                        objNote = AddDOMElement(objXBRL, "", tmpSF("tag"), tmpSF("value"), 2)
                        ' Numeric types get decimals=0, and monetary ones also unitRef. Both . and
                        ' , are turned into the machine's decimal separator, taken as the last
                        ' character of 0 formatted as "0.", so the text parses as a number before
                        ' rounding. For example, 1234,56 on a machine using . becomes 1234.56 and
                        ' is written as 1235. nonNegativeIntegerItemType is not in this list, so
                        ' those values keep their text and get only contextRef.
                        If CStr(tmpSF("datatype")) = "xbrli:integerItemType" _
                        OrElse CStr(tmpSF("datatype")) = "xbrli:monetaryItemType" _
                        OrElse CStr(tmpSF("datatype")) = "xbrli:decimalItemType" _
                        OrElse CStr(tmpSF("datatype")) = "xbrli:sharesItemType" Then
                            AddDOMAttribute(objNote, "", "decimals", "0")
                            If CStr(tmpSF("datatype")) = "xbrli:monetaryItemType" Then AddDOMAttribute(objNote, "", "unitRef", "valuuta")
                            sHelp = objNote.InnerText
                            sHelp = Replace(sHelp, ".", Right$(Vb6Format("0", "0."), 1), , , CompareMethod.Text)
                            sHelp = Replace(sHelp, ",", Right$(Vb6Format("0", "0."), 1), , , CompareMethod.Text)
                            objNote.InnerText = Round(sHelp, 0)
                            ' Both branches set contextRef to the id that EnumerateContexts stored
                            ' on the row.
                            AddDOMAttribute(objNote, "", "contextRef", tmpSF("context"))
                        Else
                            AddDOMAttribute(objNote, "", "contextRef", tmpSF("context"))
                        End If
                        tmpSF.NextRec()
                    Loop
                    EndDOMElement(objXBRL, 1)

                    .NextRec()
                Loop
            End With

        End If

        ' Flat facts: every row without a tuple name, plus the two share tuples excluded from the
        ' tuple pass, written directly under the root with the same number handling.
        tmpstr1 = "select * from tmp_xbrl where isnull(tuplename,'')='' or isnull(tuplename,'')='et-gaap:TotalSharesOfAssociatesTuple' or isnull(tuplename,'')='et-gaap:TotalSharesOfSubsidiariesTuple'"
        tmpSF = mSAFConnect.Parent.InitObject(tmpstr1, "", "", "", SAFRecordSetType.safForwardOnly)
        tmpSF.FirstRec()

        Do While Not tmpSF.EOF
            mCallback.Notify(1, enuSAFNotifies.safNotifyStep, "", Nothing)
            objNote = AddDOMElement(domXBRL, "", tmpSF("tag"), tmpSF("value"), 1)
            If CStr(tmpSF("datatype")) = "xbrli:integerItemType" _
            OrElse CStr(tmpSF("datatype")) = "xbrli:monetaryItemType" _
            OrElse CStr(tmpSF("datatype")) = "xbrli:decimalItemType" _
            OrElse CStr(tmpSF("datatype")) = "xbrli:sharesItemType" Then
                AddDOMAttribute(objNote, "", "decimals", "0")
                If CStr(tmpSF("datatype")) = "xbrli:monetaryItemType" Then AddDOMAttribute(objNote, "", "unitRef", "valuuta")
                sHelp = objNote.InnerText
                sHelp = Replace(sHelp, ".", Right$(Vb6Format("0", "0."), 1), , , CompareMethod.Text)
                sHelp = Replace(sHelp, ",", Right$(Vb6Format("0", "0."), 1), , , CompareMethod.Text)
                objNote.InnerText = Round(sHelp, 0)
                AddDOMAttribute(objNote, "", "contextRef", tmpSF("context"))
            Else
                AddDOMAttribute(objNote, "", "contextRef", tmpSF("context"))

            End If
            tmpSF.NextRec()

        Loop

        ' Closes the root on its own line and saves the instance. In package mode it is zipped
        ' below; otherwise the .xbrl file is the final output.
        domXBRL.AppendChild(domOB.CreateTextNode(vbNewLine))
        domXBRL = Nothing
        domOB.Save(tmpXBRLInstanceName)
        domOB = Nothing
        domOB = New XmlDocument
        Dim XMLreaderSettings As XmlReaderSettings

        ' With ValidationType.Schema, each problem found while reading is reported to
        ' ValidationEventHandler instead of being thrown.
        XMLreaderSettings = New XmlReaderSettings()
        XMLreaderSettings.ValidationType = ValidationType.Schema
        AddHandler XMLreaderSettings.ValidationEventHandler, AddressOf ValidationEventHandler
        ' The packaged instance is validated against the trimmed schema beside it. The plain one
        ' names only the public taxonomy schema on its server, so it is read without a schema.
        If UseSchemaRefernce Then XMLreaderSettings.Schemas.Add(Nothing, tmpXBRLSchName)
        ' Cleared so only messages from this read decide the outcome.
        xmlValidationErrors = ""

        reader = XmlReader.Create(tmpXBRLInstanceName, XMLreaderSettings)

        ' The loop body is empty on purpose: reading every node is what makes the reader validate
        ' the whole document.
        While (reader.Read())

        End While
        ' The reader is closed before zipping, so the instance file is no longer held open when it
        ' is added to the archive and deleted.
        reader.Close()
        'If XBRL file isn't valid then quit export. 
        If xmlValidationErrors <> "" Then
            ' Warnings are collected too, so any warning also aborts the export, with the full
            ' message list shown after the XML error text.
            mErrText = SStr(safStrings.str_ErrXML) & "!" & vbNewLine & vbNewLine & xmlValidationErrors
            GoTo ErrHandler
        End If
        ' Outside package mode nothing is written under the .zip name; only the .xbrl file is
        ' left.
        If UseSchemaRefernce Then

            ' Errors while building the archive do not jump to ErrHandler; success is judged
            ' afterwards from whether the file exists and from g_ZipError.
            On Error Resume Next
            ' The user has already agreed to overwrite, so any existing archive is removed before
            ' a new one is created.
            If File.Exists(FileName) Then File.Delete(FileName)
            mZip = New ZipFile
            ' Makes the zip library raise the ZipError event on failure, so mZip_ZipError can
            ' record the text.
            mZip.ZipErrorAction = ZipErrorAction.InvokeErrorEvent
            g_ZipError = ""
            mZip.Name = FileName
            ' The empty directory argument puts each file at the root of the archive, so the
            ' instance's relative schemaRef finds the schema next to it.
            mZip.AddFile(tmpXBRLInstanceName, "")
            mZip.AddFile(tmpXBRLSchName, "")
            mZip.AddFile(tmpXBRLxmlName, "")

            mZip.Save()


            ' A missing archive or a recorded zip error only shows a warning; the export still
            ' ends with the success message.
            If Not File.Exists(FileName) OrElse g_ZipError <> "" Then
                mCallback.MsgBox(1, SStr(safStrings.str_ZipFileProblem) & vbNewLine & g_ZipError, MsgBoxStyleEnum.vbExclamation, "", "", 0)
            End If
            ' The three working files are deleted whatever the zip outcome, leaving only the
            ' archive.
            File.Delete(tmpXBRLInstanceName)
            File.Delete(tmpXBRLSchName)
            File.Delete(tmpXBRLxmlName)
        End If
        domOB = Nothing

        ' Marks success, then falls through the ErrHandler label into ExitExport, which picks the
        ' success branch.
        mErrText = ""
' Reached both by error jumps and by normal fall-through; in either case control goes on to
' ExitExport, and mErrText decides which message appears.
ErrHandler:
        GoTo ExitExport
        Resume
ExitExport:
        Dim strError As String
        strError = ""
        ' Err.Description is captured before Err.Clear, so the runtime error text can follow
        ' mErrText in the failure message.
        If Err.Number <> 0 Then
            strError = Err.Description
        End If
        Err.Clear()
        On Error Resume Next

        ' Success: notification 124 closes the progress display, then the export-complete message
        ' is shown.
        If mErrText = "" Then
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, CType(1, enuSAFNotifies), "", Nothing)
                If SkipMessages Then
                Else
                    mCallback.MsgBox(124, SStr(safStrings.str_ExportOK), MsgBoxStyleEnum.vbOKOnly, "", "", 0)
                End If
            End If


        Else
            ' Failure: the same notification is sent, then mErrText and any captured runtime error
            ' are shown as a warning.
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, CType(1, enuSAFNotifies), " ", Nothing)
                mCallback.MsgBox(124, mErrText & vbNewLine & strError, MsgBoxStyleEnum.vbExclamation, "", "", 0)
            End If
        End If
' Target of cancel and early-stop jumps: it clears any error state and returns without a message.
ExitSuccess:
        Err.Clear()

    End Function


    ''' <summary>
    ''' Creates an attribute in the namespace NSM gives for the prefix and sets it on the element,
    ''' replacing any attribute of the same name. With an empty prefix and no colon in the name, the
    ''' attribute is unqualified. With the prefix xmlns, it becomes a namespace declaration. For
    ''' example, ("", "xlink:href") is split into prefix xlink and name href.
    ''' </summary>
    Private Sub AddDOMAttribute(ByRef ParentNode As XmlElement, ByVal prefix As String,
                                ByVal AttributeName As String, ByVal AttributeValue As String)

        Dim AttributeNode As XmlAttribute

        'Check first to see if AttributeName includes the 'prefix' portion. If not, then we ASSUME the prefix is empty, or ""...
        'NOTE! For simple implementations, if you don't know whether AttributeName will contain a prefix or not, then
        'pass in AttributeName expecting that AttributeName contains the prefix and use ":" in the string as you would with the ':' in the 'rack:name' beginning of an HTML tag...
        If AttributeName.Contains(":") AndAlso prefix = "" Then
            prefix = AttributeName.Substring(0, AttributeName.IndexOf(":"))
            AttributeName = AttributeName.Substring(AttributeName.IndexOf(":") + 1)
        End If

        ' The namespace lookup uses the prefix after any split, so a prefix that NSM does not know
        ' reaches CreateAttribute without a registered namespace.
        AttributeNode = domOB.CreateAttribute(prefix, AttributeName, NSM.LookupNamespace(prefix))
        AttributeNode.Value = AttributeValue
        ParentNode.SetAttributeNode(AttributeNode)
        AttributeNode = Nothing
    End Sub
    ''' <summary>
    ''' Before the element it appends a newline and TabNum tabs, so TabNum 2 puts the tag two tabs
    ''' in on a new line. It returns the new element so callers can add attributes to it.
    ''' ForceNumericValue is not read anywhere in the body.
    ''' </summary>
    Private Function AddDOMElement(ByRef ParentNode As XmlElement, ByVal prefix As String,
                                   ByVal ElementName As String, ByVal ElementValue As Object,
                                   Optional ByVal TabNum As Integer = 0,
                                   Optional ByVal ForceNumericValue As Boolean = False) As XmlElement
        Dim ElementNode As XmlElement

        ' The object value is turned into a string implicitly, so numbers such as the PeriodNdx 0
        ' are written as their text, for example "0".
        Dim tmpValue As String = ElementValue

        ParentNode.AppendChild(domOB.CreateTextNode(vbNewLine & New String(vbTab, TabNum)))

        'Check first to see if ElementName includes the 'prefix' portion. If not, then we ASSUME the prefix is empty, or ""...
        'NOTE! For simple implementations, if you don't know whether ElementName will contain a prefix or not, then
        'pass in ElementName expecting that ElementName contains the prefix and use ":" in the string as you would with the ':' in the 'rack:name' beginning of an HTML tag...
        If ElementName.Contains(":") AndAlso prefix = "" Then
            prefix = ElementName.Substring(0, ElementName.IndexOf(":"))
            ElementName = ElementName.Substring(ElementName.IndexOf(":") + 1)
        End If

        ElementNode = domOB.CreateElement(prefix, ElementName, NSM.LookupNamespace(prefix))
        ' An empty string adds no text node, so the element is saved as an empty element.
        If tmpValue <> "" Then ElementNode.InnerText = tmpValue
        ParentNode.AppendChild(ElementNode)
        AddDOMElement = ElementNode

    End Function
    'Acts, as a subroutine as parameters ChildNode and ParentNode are passed by ByRef so as to return the value created. 
    Private Sub StartDOMElement(ByRef ChildNode As XmlElement, ByRef ParentNode As XmlElement, ByVal prefix As String,
                                   ByVal ElementName As String,
                                   Optional ByVal TabNum As Integer = 0)

        ' Writes the newline and TabNum tabs before the opening tag. The caller must later call
        ' EndDOMElement with a matching TabNum, so the closing tag lines up with the opening tag.
        ParentNode.AppendChild(domOB.CreateTextNode(vbNewLine & New String(vbTab, TabNum)))

        'Check first to see if ElementName includes the 'prefix' portion. If not, then we ASSUME the prefix is empty, or ""...
        'NOTE! For simple implementations, if you don't know whether ElementName will contain a prefix or not, then
        'pass in ElementName expecting that ElementName contains the prefix and use ":" in the string as you would with the ':' in the 'rack:name' beginning of an HTML tag...
        If ElementName.Contains(":") AndAlso prefix = "" Then
            prefix = ElementName.Substring(0, ElementName.IndexOf(":"))
            ElementName = ElementName.Substring(ElementName.IndexOf(":") + 1)
        End If

        ' The new element is created in the namespace NSM gives for the resolved prefix, appended
        ' to ParentNode and handed back through ChildNode.
        ChildNode = domOB.CreateElement(prefix, ElementName, NSM.LookupNamespace(prefix))
        ParentNode.AppendChild(ChildNode)
    End Sub

    ''' <summary>
    ''' Appends a newline and TabNum tabs as the element's last child, so the closing tag is
    ''' indented to match StartDOMElement; TabNum 0 adds nothing. The caller's variable is then set
    ''' to Nothing through ByRef, so it cannot be reused by mistake.
    ''' </summary>
    Private Sub EndDOMElement(ByRef ChildNode As XmlElement, Optional ByVal TabNum As Integer = 0)

        If TabNum <> 0 Then
            ChildNode.AppendChild(domOB.CreateTextNode(vbNewLine & New String(vbTab, TabNum)))
        End If
        ChildNode = Nothing

    End Sub
    'Returns True if field exists
    Private Function FieldExists(ByRef SAFObj As ISAFObject, ByVal FieldName As String) As Boolean
        Dim tmp
        ' Any error while reading the field jumps to NoSuchField, and the function returns its
        ' default False.
        On Error GoTo NoSuchField
        tmp = SAFObj(FieldName)
        FieldExists = True
        Exit Function
NoSuchField:
        Exit Function

    End Function

    'Create temp table to put records into
    Private Function CreateXBRLExportTable()
        ' Dropping first lets the table be rebuilt on every run. On Error Resume Next hides the
        ' error raised when the table does not exist yet, and likewise any error from the create.
        Dim CreateTableStmt As String

        On Error Resume Next
        CreateTableStmt = "drop table tmp_XBRL"
        mSAFConnect.ExecuteSQL(CreateTableStmt, SQLExecuteEnum.safSQLReply)

        ' value holds each fact's text. value2 holds custom-row text that the substitution update
        ' in InsertDataIntoTable copies into value. context is filled later by EnumerateContexts,
        ' lisareaid groups tuple rows, and lisanr carries the note text used for the notes XML.
        CreateTableStmt = "create table tmp_XBRL " & _
            "(emptymode nvarchar(255), inverted tinyint, tuplename nvarchar(255), code nvarchar(255), tag nvarchar(255), datatype nvarchar(255), " & _
            "[value] ntext, [value2] ntext, " & _
            "abstract nvarchar(255), begindate datetime, enddate datetime, isinstant tinyint, periodtype nvarchar(255), " & _
            "explicitmember nvarchar(255), typedmember nvarchar(255), hypercube nvarchar(255), hypercubename nvarchar(255), " & _
            "context nvarchar(255), lisareaid int, lisanr nvarchar(255), hcname nvarchar(255) )"
        mSAFConnect.ExecuteSQL(CreateTableStmt, SQLExecuteEnum.safSQLReply)
    End Function

    Private Function InsertDataIntoTable() As Boolean
        Dim SQLStmt1, SQLStmt2, SQLStmt3 As String
        Dim bRes As Boolean
        Dim AllColumns As Boolean
        Dim TmpDT As Date
        Dim lIndex As Integer
        Dim i As Integer

        Dim TmpSf As ISAFObject

        On Error GoTo ErrHandler
        ' The progress maximum of 45 matches the steps that follow: four loops of 11 columns each,
        ' plus the single memo insert, give 4 × 11 + 1 = 45.
        mCallback.Notify(1, enuSAFNotifies.safNotifyMax, SStr(safStrings.str_InsertingData), 45)

        ' Only the latest report year is exported; every insert below filters fprt.reportyear or
        ' f.reportyear on this value.
        SQLStmt1 = "select max(reportyear) as reportyear from fpreport"
        TmpSf = mSAFConnect.Parent.InitObject(SQLStmt1, "", "", "", SAFRecordSetType.safForwardOnly)
        If TmpSf.Count > 0 Then
            mMaxYear = CInt(TmpSf("ReportYear"))
        End If
        ' The begin date of the SAF3 period is kept in TmpDT, so the second zero-pruning pass can
        ' recognize beginning-of-period values.
        SQLStmt1 = "select year(begindate) as pre, begindate as predate from frtaxonomyperiod where safindex='SAF3'"
        TmpSf = mSAFConnect.Parent.InitObject(SQLStmt1, "", "", "", SAFRecordSetType.safForwardOnly)
        If TmpSf.Count > 0 Then
            lIndex = CInt(TmpSf("pre"))
            TmpDT = TmpSf("predate")
        End If

        SQLStmt1 = "select iscertified from fpreport group by iscertified"
        TmpSf = mSAFConnect.Parent.InitObject(SQLStmt1, "", "", "", SAFRecordSetType.safForwardOnly)

        If TmpSf.Count > 1 Then
            AllColumns = True
        Else
            SQLStmt1 = "select iscertified, reportyear from fpreport group by iscertified,reportyear"
            TmpSf = mSAFConnect.Parent.InitObject(SQLStmt1, "", "", "", CType(8, SAFRecordSetType))
            If TmpSf.Count > 1 Then
                AllColumns = True
            End If
        End If

        SQLStmt2 = ""
        ' The two insert heads differ only in value2. SQLStmt3 is used just for the hypercube
        ' loop, whose select also returns value2; every other select must match SQLStmt1's column
        ' order.
        SQLStmt1 = "insert into tmp_XBRL (emptymode, inverted, tuplename,code,tag,datatype,[value],abstract,begindate,enddate, isinstant,periodtype,explicitmember,typedmember,hypercube,hypercubename,context,lisareaid, lisanr, hcname) "
        SQLStmt3 = "insert into tmp_XBRL (emptymode, inverted, tuplename,code,tag,datatype,[value],abstract,begindate,enddate, isinstant,periodtype,explicitmember,typedmember,hypercube,hypercubename,context,lisareaid,[value2],lisanr,hcname) "

        'FRTaxonomyPeriod period has beginning of last year (in this case beginning of Oct 2009) and end of this year (in this case: end of Dec 2010)
        'List of fpreports is below: tmpfp has one column per report, different periods allowed for different reports
        'Multiple lines can be returned as different rows in fpreportrow are written for each column in fpreportrow as well as each row in frdescription

        For i = 1 To 11 Step 1
            ' Pass 1 covers non-inverted, non-hypercube numeric rows. For column i it reads
            ' colNname and colNvalue, so i = 3 reads col3name and col3value. The column name is
            ' matched to frdescriptioncol to find the abstract and the explicit dimension. The
            ' period is taken from the row, then the column, then the description period whose end
            ' matches the report end, whichever comes first.
            mCallback.Notify(1, enuSAFNotifies.safNotifyStep, "", Nothing)

            SQLStmt2 = " select fdr.emptymode, fdr.inverted, null as tuplename, fdr.code,fprt.tagname as tag, fprt.datatype,cast(fprt.col" & i & "value as nvarchar(255)) as [value]," _
                & "a.tagname as abstract, " _
                & "coalesce(pp1.begindate,pp2.begindate,pp3.begindate) as begindate, " _
                & "coalesce(pp1.enddate,pp2.enddate,pp3.enddate) as enddate, " _
                & "coalesce(pp1.isinstant,pp2.isinstant,pp3.isinstant) as isinstant, " _
                & "fprt.periodtype," _
                & "dim.tagname as explicitMember,tdim.tagname as typedMember, " _
                & "h.tagname as hypercube,null As hypercubename, null as context, null as lisareaid, " _
                & "fprt.extrasnums as lisanr, aa.code as hcname " _
                & "From (" _
                & "select f.idfrdescription, f.endperiod, f.reportyear, fr.idfpreport, fr.col" & i & "name, t.tagname, fr.idfrtaxonomy, t.datatype, fr.colmemo, fr.col" & i & "value, " _
                    & "t.substitutionGroup , t.periodtype, p.idfrtaxonomyperiod,fr.extrasnums " _
                    & "from fpreport f inner join fpreportrow fr on fr.idfpreport=f.id " _
                    & "inner join frtaxonomy t on t.id=fr.idfrtaxonomy " _
                    & "left join ( " _
                    & "select fp.enddate,p.idfrdescription, p.idfrtaxonomyperiod " _
                        & "from frdescriptionperiod p " _
                        & "inner join frtaxonomyperiod fp on fp.id=p.idfrtaxonomyperiod" _
                    & ") p on p.idfrdescription=f.idfrdescription and p.enddate=f.endperiod " _
                & ") as fprt inner join (" _
                    & "select d.code, d.idfrtaxonomyperiod, r.idfrdescription, r.idfrtaxonomy, " _
                    & "r.iddimension, r.idhypercube, d.inverted, d.emptymode, d.include, " _
                    & "r.idfrtaxonomyperiod as idfrtaxonomyperiod_r, " _
                    & "d.sortno, r.sortno as sortno_r, r.idallocation from frdescription d " _
                        & " inner join frdescriptionrow r on r.idfrdescription=d.id" _
                & " ) as fdr on fdr.idfrdescription=fprt.idfrdescription and fdr.idfrtaxonomy=fprt.idfrtaxonomy" _
                & " inner join (select isnull(t.name,  p.code) as name, " _
                    & "c.idfrtaxonomy,c.idfrtaxonomyperiod,c.idfrdescription, C.iddimension " _
                    & "from frdescriptioncol c " _
                    & "left join frtaxonomy t on t.id=c.idfrtaxonomy left join frtaxonomyperiod p on p.id=c.idfrtaxonomyperiod " _
                & ") c on c.name=fprt.col" & i & "name and c.idfrdescription=fprt.idfrdescription" _
                & " left join frtaxonomy a on a.id=c.idfrtaxonomy and a.name=c.name " _
                & "left join frtaxonomy dim on dim.id=c.iddimension " _
                & "left join frtaxonomy tdim on tdim.id=fdr.iddimension " _
                & "left join frtaxonomy h on h.id=fdr.idhypercube " _
                & "left join frtaxonomy aa on aa.id=fdr.idallocation " _
                & "left join frtaxonomyperiod pp1 on pp1.id=fdr.idfrtaxonomyperiod_r " _
                & "left join frtaxonomyperiod pp2 on pp2.id=c.idfrtaxonomyperiod " _
                & "left join frtaxonomyperiod pp3 on pp3.id=fprt.idfrtaxonomyperiod" _
                & " where fprt.col" & i & "name<>'' and fdr.inverted=0"
            ' Elements in substitution group T are left out here because tuple elements are loaded
            ' by the custom-row pass. fdr.include<>0 keeps only descriptions marked for inclusion.
            SQLStmt2 = SQLStmt2 & " and fprt.reportyear=" & mMaxYear _
                & " and fprt.substitutiongroup<>'T'" _
                & " and h.tagname is null and fdr.include<>0" _
                & " and fprt.datatype in ('xbrli:integerItemType', 'xbrli:nonNegativeIntegerItemType','xbrli:monetaryItemType', 'xbrli:decimalItemType','xbrli:sharesItemType')"
            ' bRes is not checked; a failing statement raises an error instead, which goes to
            ' ErrHandler.
            bRes = mSAFConnect.ExecuteSQL(SQLStmt1 & SQLStmt2, SQLExecuteEnum.safSQLReply)
        Next

        For i = 1 To 11 Step 1
            mCallback.Notify(1, enuSAFNotifies.safNotifyStep, "", Nothing)
            ' Pass 2 covers hypercube rows. value is the custom row's colNvalue and value2 is the
            ' custom description row's colNtext, and lisareaid is the custom row's id.
            ' hypercubename comes from fqdesccustomrow. Only rows with no period of their own are
            ' taken.
            SQLStmt2 = " select fdr.emptymode, fdr.inverted, null as tuplename, fdr.code,fprt.tagname as tag, fprt.datatype," _
                & " cast(fc.col" & i & "value as nvarchar(255)) as [value],"
            SQLStmt2 = SQLStmt2 & " a.tagname as abstract, coalesce(pp1.begindate, pp2.begindate," _
                & "pp3.begindate) as begindate, coalesce(pp1.enddate,pp2.enddate,pp3.enddate) as enddate, coalesce(pp1.isinstant,pp2.isinstant,pp3.isinstant) as isinstant, " _
                & "fprt.periodtype, dim.tagname as explicitMember, tdim.tagname as typedMember, h.tagname as hypercube, fq.hypercubename, null as context," _
                & " fc.id as lisareaid, cast(fq.col" & i & "text as nvarchar(4000)) as [value2], fc.extrasnums as lisanr,aa.code as hcname" _
                & " From (" _
                & "select f.idfrdescription, f.endperiod,f.reportyear, fr.idfpreport," _
                & " fr.col" & i & "name, t.tagname, fr.idfrtaxonomy, t.datatype, fr.colmemo, fr.col" & i & "value, " _
                    & "t.substitutiongroup, t.periodtype, p.idfrtaxonomyperiod,fr.id as idfpreportrow from fpreport f " _
                    & "inner join fpreportrow fr on fr.idfpreport=f.id " _
                    & "inner join frtaxonomy t on t.id=fr.idfrtaxonomy " _
                    & "left join (select fp.enddate,p.idfrdescription, p.idfrtaxonomyperiod" _
                    & " from frdescriptionperiod p inner join frtaxonomyperiod fp on fp.id=p.idfrtaxonomyperiod"
            SQLStmt2 = SQLStmt2 & " ) p on p.idfrdescription=f.idfrdescription and p.enddate=f.endperiod ) as fprt" _
            & " inner join (select d.code, d.idfrtaxonomyperiod, r.idfrdescription, r.idfrtaxonomy," _
            & " r.iddimension, r.idhypercube, d.inverted, d.emptymode, d.include, " _
            & " r.idfrtaxonomyperiod as idfrtaxonomyperiod_r, " _
            & " d.sortno, r.sortno as sortno_r, r.idallocation" _
            & " from frdescription d" _
            & " inner join frdescriptionrow r on r.idfrdescription=d.id ) as fdr on fdr.idfrdescription=fprt.idfrdescription and fdr.idfrtaxonomy=fprt.idfrtaxonomy" _
            & " inner join (select isnull(t.name,  p.code) as name, c.idfrtaxonomy,c.idfrtaxonomyperiod,c.idfrdescription, C.iddimension" _
            & " from frdescriptioncol c  left join frtaxonomy t on t.id=c.idfrtaxonomy " _
            & "left join frtaxonomyperiod p on p.id=c.idfrtaxonomyperiod ) c" _
            & " on c.name=fprt.col" & i & "name and c.idfrdescription=fprt.idfrdescription" _
            & " left join frtaxonomy a on a.id=c.idfrtaxonomy and a.name=c.name" _
            & " inner join fpreportcustomrow fc on fc.idfpreportrow=fprt.idfpreportrow" _
            & " inner join fqdesccustomrow fq on fq.id=fc.idfqdesccustomrow" _
            & " left join frtaxonomy dim on dim.id=c.iddimension" _
            & " left join frtaxonomy tdim on tdim.id=fdr.iddimension" _
            & " left join frtaxonomy h on h.id=fdr.idhypercube" _
            & " left join frtaxonomy aa on aa.id=fdr.idallocation" _
            & " left join frtaxonomyperiod pp1 on pp1.id=fdr.idfrtaxonomyperiod_r" _
            & " left join frtaxonomyperiod pp2 on pp2.id=c.idfrtaxonomyperiod" _
            & " left join frtaxonomyperiod pp3 on pp3.id=fprt.idfrtaxonomyperiod" _
            & " where fprt.col" & i & "name<>'' and fdr.inverted=0"
            SQLStmt2 = SQLStmt2 & " and fprt.reportyear=" & mMaxYear _
                & " and fprt.substitutiongroup<>'T'" _
                & " and h.tagname is not null and fdr.include<>0 " _
                & " and fdr.idfrtaxonomyperiod_r is null"

            ' Uses SQLStmt3 because this select supplies value2.
            bRes = mSAFConnect.ExecuteSQL(SQLStmt3 & SQLStmt2, SQLExecuteEnum.safSQLReply)
        Next

        'Different from the one above in that we do not need link  to fqdesccustomrow and fpreportcustomrow
        mCallback.Notify(1, enuSAFNotifies.safNotifyStep, "", Nothing)
        ' A single statement loads non-numeric, non-abstract elements. The value is the row's
        ' memo, the period comes from the description's own period, and only rows with a non-empty
        ' first column name count.
        SQLStmt2 = " select fdr.emptymode, fdr.inverted, null as tuplename, fdr.code,fprt.tagname as tag, fprt.datatype," _
            & "fprt.colmemo  as [value], null as abstract,pp.begindate,pp.enddate,pp.isinstant, fprt.periodtype," _
            & "null as explicitMember,null as typedMember, null as hypercube,null As hypercubename, null as context, null as lisareaid, fprt.extrasnums as lisanr, null as hcname" _
            & " From (" _
            & "select f.idfrdescription, f.endperiod, f.reportyear, fr.idfpreport, fr.col1name, t.tagname, fr.idfrtaxonomy, t.datatype, fr.colmemo, fr.col1value," _
            & " t.substitutionGroup , t.periodtype, p.idfrtaxonomyperiod, t.isAbstract,fr.extrasnums" _
            & " from fpreport f " _
            & "inner join fpreportrow fr on fr.idfpreport=f.id " _
            & "inner join frtaxonomy t on t.id=fr.idfrtaxonomy" _
            & " left join ( select fp.enddate,p.idfrdescription, p.idfrtaxonomyperiod" _
            & " from frdescriptionperiod p inner join frtaxonomyperiod fp on fp.id=p.idfrtaxonomyperiod ) p" _
            & " on p.idfrdescription=f.idfrdescription and p.enddate=f.endperiod ) as fprt" _
            & " inner join (select d.code, d.idfrtaxonomyperiod, r.idfrdescription, " _
            & "r.idfrtaxonomy, r.iddimension, r.idhypercube, d.inverted, d.emptymode, d.include, " _
            & "r.idfrtaxonomyperiod as idfrtaxonomyperiod_r,"
        SQLStmt2 = SQLStmt2 & " d.sortno, r.sortno as sortno_r from frdescription d" _
            & " inner join frdescriptionrow r on r.idfrdescription=d.id ) as fdr on" _
            & " fdr.idfrdescription=fprt.idfrdescription and fdr.idfrtaxonomy=fprt.idfrtaxonomy" _
            & " left join frtaxonomyperiod pp on pp.id=fdr.idfrtaxonomyperiod" _
            & " where fprt.col1name<>'' and fprt.reportyear=" & mMaxYear _
            & " and fprt.substitutiongroup<>'T' and fprt.isabstract=0 and fdr.include<>0 " _
            & " and fprt.datatype not in ('xbrli:integerItemType', 'xbrli:nonNegativeIntegerItemType','xbrli:monetaryItemType', 'xbrli:decimalItemType','xbrli:sharesItemType')"

        bRes = mSAFConnect.ExecuteSQL(SQLStmt1 & SQLStmt2, SQLExecuteEnum.safSQLReply)

        For i = 1 To 11 Step 1
            mCallback.Notify(1, enuSAFNotifies.safNotifyStep, "", Nothing)
            ' Pass 3 covers custom tuple rows. The tuple name and element come from frtaxonomytype
            ' through idfrtaxonomytypeN, so column 4 joins on idfrtaxonomytype4. Non-numeric types
            ' take the colNtext value and numeric ones the colNvalue value. The period is the
            ' taxonomy period whose code equals the column name, falling back to the description's
            ' period.
            SQLStmt2 = " select d.emptymode, d.inverted, tu.tagname as tuplename, d.code,t.tagname as tag, t.datatype," _
                & " case when t.datatype not in ('xbrli:integerItemType', 'xbrli:nonNegativeIntegerItemType','xbrli:monetaryItemType', 'xbrli:decimalItemType','xbrli:sharesItemType') then " _
                & " cast(fq.col" & i & "text as nvarchar(4000)) else " _
                & " cast(fc.col" & i & "value as nvarchar(255)) end as [value]," _
                & " NULL as abstract, coalesce(pp.begindate,fp.begindate) as begindate, coalesce(pp.enddate,fp.enddate) as enddate, coalesce(pp.isinstant,fp.isinstant) as isinstant, " _
                & "t.periodtype, null as explicitMember, null as typedMember, null as hypercube," _
                & " null As hypercubename, null as context, fc.id as lisareaid,fc.extrasnums as lisanr, null as hcname" _
                & " from fpreportcustomrow fc" _
                & " inner join fpreportrow fr on fr.id=fc.idfpreportrow" _
                & " inner join fqdesccustomrow fq on fq.id=fc.idfqdesccustomrow" _
                & " inner join fpreport f on f.id=fr.idfpreport" _
                & " inner join frdescription d on d.id=f.idfrdescription" _
                & " inner join frtaxonomytype ft on ft.id=fc.idfrtaxonomytype" & i _
                & " inner join frtaxonomy t on t.id=ft.idelement" _
                & " inner join frtaxonomy tu on tu.id=ft.idfrtaxonomy" _
                & " left join frtaxonomyperiod pp on pp.code=fc.col" & i & "name" _
                & " left join frtaxonomyperiod fp on fp.id=d.idfrtaxonomyperiod"

            ' Custom rows are not filtered on substitution group or the inverted flag; only
            ' inclusion, a non-empty column name and the report year are checked.
            SQLStmt2 = SQLStmt2 _
                & " where d.include<>0 and fc.col" & i & "name<>''" _
                & " and f.reportyear=" & mMaxYear

            bRes = mSAFConnect.ExecuteSQL(SQLStmt1 & SQLStmt2, SQLExecuteEnum.safSQLReply)
        Next

        '(2) Next: make sure that reportyear is the same for all the reports that we're dealing with. 
        For i = 1 To 11 Step 1
            mCallback.Notify(1, enuSAFNotifies.safNotifyStep, "", Nothing)
            ' Pass 4 covers inverted descriptions, where the roles are swapped. The column's
            ' taxonomy element becomes the fact tag, and the row's element becomes the abstract.
            ' Explicit and typed dimensions are likewise taken from the opposite sides compared
            ' with pass 1.
            SQLStmt2 = " select fdr.emptymode, fdr.inverted, null as tuplename, fdr.code,c.tagname as tag, c.datatype," _
                    & "cast(fprt.col" & i & "value as nvarchar(255)) as [value], fprt.tagname as abstract, " _
                    & "coalesce(pp1.begindate,pp2.begindate, pp3.begindate) as begindate," _
                    & " coalesce(pp1.enddate, pp2.enddate,pp3.enddate) as enddate," _
                    & " coalesce(pp1.isinstant,pp2.isinstant,pp3.isinstant) as isinstant, c.periodtype," _
                    & "dim.tagname as explicitMember,tdim.tagname as typedMember, h.tagname as hypercube,null As hypercubename, " _
                    & "null as context, null as lisareaid,fprt.extrasnums as lisanr, null as hcname" _
                    & " From (select f.idfrdescription, f.endperiod,f.reportyear, fr.idfpreport, fr.col" & i & "name, a.isabstract, a.tagname, fr.idfrtaxonomy,  fr.colmemo, " _
                    & "fr.col" & i & "value, p.idfrtaxonomyperiod, fr.idfrtaxonomyperiod as idfrtaxonomyperiod_fr,fr.extrasnums" _
                    & " from fpreport f" _
                    & " inner join fpreportrow fr on fr.idfpreport=f.id" _
                    & " left join frtaxonomy a on a.id=fr.idfrtaxonomy" _
                    & " left join ( select fp.enddate,p.idfrdescription, p.idfrtaxonomyperiod" _
                    & " from frdescriptionperiod p inner join frtaxonomyperiod fp" _
                    & " on fp.id=p.idfrtaxonomyperiod ) p on p.idfrdescription=f.idfrdescription and p.enddate=f.endperiod) as fprt" _
                    & " inner join (select t.name,"
            ' The description row is matched either on the same taxonomy element or, when the
            ' description row has no element, on the same period as the report row.
            SQLStmt2 = SQLStmt2 _
                & " c.idfrtaxonomy,c.idfrtaxonomyperiod,c.idfrdescription," _
                & " c.iddimension,c.idhypercube, t.tagname, t.datatype, t.periodtype, t.substitutionGroup " _
                & "from frdescriptioncol c inner join frtaxonomy t on t.id=c.idfrtaxonomy) as c on c.name=fprt.col" & i & "name and c.idfrdescription=fprt.idfrdescription" _
                & " left join ( select d.code, d.idfrtaxonomyperiod, r.idfrdescription, r.idfrtaxonomy," _
                & " r.iddimension, r.idhypercube, d.inverted, d.emptymode, d.include, " _
                & " r.idfrtaxonomyperiod as idfrtaxonomyperiod_r, " _
                & " d.sortno, r.sortno as sortno_r" _
                & " from frdescription d" _
                & " left join frdescriptionrow r on r.idfrdescription=d.id) as fdr on fdr.idfrdescription=fprt.idfrdescription and (fdr.idfrtaxonomy=fprt.idfrtaxonomy or (fdr.idfrtaxonomyperiod_r=fprt.idfrtaxonomyperiod_fr and  fdr.idfrtaxonomy is null))" _
                & " left join frtaxonomy dim on dim.id=fdr.iddimension" _
                & " left join frtaxonomy tdim on tdim.id=c.iddimension" _
                & " left join frtaxonomy h on h.id=c.idhypercube" _
                & " left join frtaxonomyperiod pp1 on pp1.id=fdr.idfrtaxonomyperiod_r" _
                & " left join frtaxonomyperiod pp2 on pp2.id=c.idfrtaxonomyperiod" _
                & " left join frtaxonomyperiod pp3 on pp3.id=fprt.idfrtaxonomyperiod" _
                & " Where fdr.include<>0 and  fprt.col" & i & "name<>'' and fdr.inverted<>0 and c.substitutiongroup<>'T'"

            SQLStmt2 = SQLStmt2 & " and fprt.reportyear=" & mMaxYear _
              & " and c.datatype in ('xbrli:integerItemType', 'xbrli:nonNegativeIntegerItemType','xbrli:monetaryItemType', 'xbrli:decimalItemType','xbrli:sharesItemType')" _
                & " and ((fdr.idfrtaxonomyperiod_r is null or fdr.idfrtaxonomy is null)"

            'If frdescriptionrow joining period is not null either frdescription joining period must be NULL - ie not joined to frdescriptionrow or the Id of the joining period of both and this row's id must match
            SQLStmt2 = SQLStmt2 & " or (fdr.idfrtaxonomyperiod_r is not null and fdr.idfrtaxonomy is not null and fprt.isabstract<>0))"

            bRes = mSAFConnect.ExecuteSQL(SQLStmt1 & SQLStmt2, SQLExecuteEnum.safSQLReply)
        Next

        'Translate dimensions into SAF-T FA format
        'Changing dimensional data to SAF-T format. As lisanr3 will be used to decode dimension if need be. 


        SQLStmt2 = "update x set x.tag=f.tagname, x.datatype=f.datatype, x.value=x.value2 " _
            & "from  tmp_xbrl x, frtaxonomy fx, frtaxonomy dx, frtaxonomysubst s, frtaxonomy f " _
            & "where fx.tagname=x.tag  and dx.tagname=x.explicitmember " _
            & " and s.iddimension=dx.id and s.idfrtaxonomy=fx.id  and f.id=s.idelement"


        ' For rows whose tag and explicit member have an entry in frtaxonomysubst, the tag and
        ' datatype are replaced by the substitute element and value is set to value2. Rows loaded
        ' without value2 end up with a NULL value if they match.
        mSAFConnect.ExecuteSQL(SQLStmt2, SQLExecuteEnum.safSQLReply)


        'Following code written to comply with the problem 22488: (1)Wherein, the abstract element is null. (2) It must be a zero value. (3) cannot be the current year's value that is zero (and last year's is positive) .(begindate=sqldate) 
        'For code/element/begindate datatype and periods can be ignored as well. As should. This applies to simple values where abstract is null. 
        SQLStmt2 = "delete x from tmp_xbrl x " _
            & " where (cast(x.[value] as nvarchar(255))='0' or cast(x.[value] as nvarchar(255))='0.00') and x.datatype in('xbrli:monetaryItemType', 'xbrli:decimalItemType','xbrli:sharesItemType','xbrli:integerItemType', 'xbrli:nonNegativeIntegerItemType')" _
            & " and x.abstract is null and x.tag not in ('et-gaap:Remuneration','et-gaap:AverageNumberOfEmployeesInFullTimeEquivalentUnits')" _
            & " and not exists" _
                & " ( select *" _
                    & " from tmp_xbrl a" _
                    & " Where 1 = 1" _
                    & " and x.tag=a.tag" _
                    & " and x.code=a.code" _
                    & " and not (cast(a.[value] as nvarchar(255))='0' or cast(a.[value] as nvarchar(255))='0.00')" _
                    & " and isnull(x.explicitmember,'')=isnull(a.explicitmember,'')" _
                    & " and isnull(x.typedmember,'')=isnull(a.typedmember,'')" _
                    & " and isnull(x.hypercube,'')=isnull(a.hypercube,'')" _
                    & " and isnull(x.hypercubename,'')=isnull(a.hypercubename,'')" _
                    & " and isnull(x.lisareaid,'')=isnull(a.lisareaid,'')" _
                    & " and a.datatype in('xbrli:integerItemType', 'xbrli:nonNegativeIntegerItemType','xbrli:monetaryItemType', 'xbrli:decimalItemType','xbrli:sharesItemType')" _
                & ")"
        ' Zero and 0.00 are compared as text, so a value stored as 0.0 or 0,00 does not count as
        ' zero in any pruning pass.
        mSAFConnect.ExecuteSQL(SQLStmt2, SQLExecuteEnum.safSQLReply)


        'Simple data. Basically any zeros not enddate but begindate (aka 'for current year' or even 'at beginning'), needed as some data may have value at start of year (but no value at end e.g.) MixedPreferredSharesWithNoTwoVotingRightsForOneShareItemType  etet-gaap:TotalSharesOfSubsidiariesTuple for example
        SQLStmt2 = "delete x from tmp_xbrl x " _
            & " where (cast(x.[value] as nvarchar(255))='0' or cast(x.[value] as nvarchar)='0.00') and x.datatype in('xbrli:monetaryItemType', 'xbrli:decimalItemType','xbrli:sharesItemType','xbrli:integerItemType', 'xbrli:nonNegativeIntegerItemType')" _
            & " and x.abstract is null and x.inverted=0" _
            & " and x.begindate=" & SQLDate(TmpDT, False, True) _
                & " and not exists" _
                & " ( select *" _
                    & " from tmp_xbrl a" _
                    & " Where 1 = 1" _
                    & " and x.code=a.code" _
                    & " and x.begindate=a.begindate" _
                    & " and x.enddate=a.enddate" _
                    & " and not (cast(a.[value] as nvarchar(255))='0' or cast(a.[value] as nvarchar)='0.00')" _
                    & " and isnull(x.explicitmember,'')=isnull(a.explicitmember,'')" _
                    & " and isnull(x.typedmember,'')=isnull(a.typedmember,'')" _
                    & " and isnull(x.hypercube,'')=isnull(a.hypercube,'')" _
                    & " and isnull(x.hypercubename,'')=isnull(a.hypercubename,'')" _
                    & " and isnull(x.lisareaid,'')=isnull(a.lisareaid,'')" _
                    & " and a.datatype in('xbrli:integerItemType', 'xbrli:nonNegativeIntegerItemType','xbrli:monetaryItemType', 'xbrli:decimalItemType','xbrli:sharesItemType')" _
                & ")"
        ' Second pass: zero simple facts whose begin date equals the SAF3 begin date are dropped
        ' unless the same code and period have a non-zero value for any tag. The check is by code,
        ' not by tag.
        mSAFConnect.ExecuteSQL(SQLStmt2, SQLExecuteEnum.safSQLReply)

        'Table data
        SQLStmt2 = "delete x from tmp_xbrl x " _
            & " where (cast(x.[value] as nvarchar(255))='0' or cast(x.[value] as nvarchar(255))='0.00') and x.datatype in('xbrli:monetaryItemType', 'xbrli:decimalItemType','xbrli:sharesItemType','xbrli:integerItemType', 'xbrli:nonNegativeIntegerItemType')" _
            & " and x.abstract is not null and x.inverted=0 and x.emptymode=''" _
                & " and not exists" _
                & " ( select *" _
                    & " from tmp_xbrl a" _
                    & " Where 1 = 1" _
                    & " and x.tag=a.tag" _
                    & " and x.code=a.code" _
                    & " and x.begindate=a.begindate" _
                    & " and x.enddate=a.enddate" _
                    & " and not (cast(a.[value] as nvarchar(255))='0' or cast(a.[value] as nvarchar(255))='0.00')" _
                    & " and isnull(x.explicitmember,'')=isnull(a.explicitmember,'')" _
                    & " and isnull(x.typedmember,'')=isnull(a.typedmember,'')" _
                    & " and isnull(x.hypercube,'')=isnull(a.hypercube,'')" _
                    & " and isnull(x.hypercubename,'')=isnull(a.hypercubename,'')" _
                    & " and isnull(x.lisareaid,'')=isnull(a.lisareaid,'')" _
                    & " and a.datatype in('xbrli:integerItemType', 'xbrli:nonNegativeIntegerItemType','xbrli:monetaryItemType', 'xbrli:decimalItemType','xbrli:sharesItemType')" _
                & ")"
        ' Table facts, non-inverted, empty emptymode: a zero is dropped unless the same tag and
        ' code have a non-zero value for the same begin and end dates.
        mSAFConnect.ExecuteSQL(SQLStmt2, SQLExecuteEnum.safSQLReply)

        SQLStmt2 = "delete x from tmp_xbrl x" _
            & " where (cast(x.[value] as nvarchar(255))='0' or cast(x.[value] as nvarchar(255))='0.00') and x.datatype in('xbrli:monetaryItemType', 'xbrli:decimalItemType','xbrli:sharesItemType','xbrli:integerItemType', 'xbrli:nonNegativeIntegerItemType')" _
            & " and x.abstract is not null and x.inverted=0 and x.emptymode='P'" _
                & " and not exists" _
                & " ( select *" _
                    & " from tmp_xbrl a" _
                    & " Where 1 = 1" _
                    & " and x.tag=a.tag" _
                    & " and x.code=a.code" _
                    & " and not (cast(a.[value] as nvarchar(255))='0' or cast(a.[value] as nvarchar(255))='0.00')" _
                    & " and isnull(x.explicitmember,'')=isnull(a.explicitmember,'')" _
                    & " and isnull(x.typedmember,'')=isnull(a.typedmember,'')" _
                    & " and isnull(x.hypercube,'')=isnull(a.hypercube,'')" _
                    & " and isnull(x.hypercubename,'')=isnull(a.hypercubename,'')" _
                    & " and isnull(x.lisareaid,'')=isnull(a.lisareaid,'')" _
                    & " and a.datatype in('xbrli:integerItemType', 'xbrli:nonNegativeIntegerItemType','xbrli:monetaryItemType', 'xbrli:decimalItemType','xbrli:sharesItemType')" _
                & ")"

        ' Same as the previous pass for emptymode P, except that a non-zero value in any period of
        ' the same tag and code keeps the zero.
        mSAFConnect.ExecuteSQL(SQLStmt2, SQLExecuteEnum.safSQLReply)

        SQLStmt2 = "delete x from tmp_xbrl x " _
            & " where (cast(x.[value] as nvarchar(255))='0' or cast(x.[value] as nvarchar(255))='0.00') and x.datatype in('xbrli:monetaryItemType', 'xbrli:decimalItemType','xbrli:sharesItemType','xbrli:integerItemType', 'xbrli:nonNegativeIntegerItemType')" _
            & " and x.abstract is not null and x.inverted=0 and x.emptymode=''" _
            & " and x.explicitmember<>'et-gaap:AllocationByRemainingMaturityDimension'" _
                & " and not exists" _
                & " ( select *" _
                    & " from tmp_xbrl a" _
                    & " Where 1 = 1" _
                    & " and x.abstract=a.abstract" _
                    & " and x.code=a.code" _
                    & " and not (cast(a.[value] as nvarchar(255))='0' or cast(a.[value] as nvarchar(255))='0.00')" _
                    & " and isnull(x.explicitmember,'')=isnull(a.explicitmember,'')" _
                    & " and isnull(x.typedmember,'')=isnull(a.typedmember,'')" _
                    & " and isnull(x.hypercube,'')=isnull(a.hypercube,'')" _
                    & " and isnull(x.lisareaid,'')=isnull(a.lisareaid,'')" _
                    & " and a.datatype in('xbrli:integerItemType', 'xbrli:nonNegativeIntegerItemType','xbrli:monetaryItemType', 'xbrli:decimalItemType','xbrli:sharesItemType')" _
                & ")"
        ' Non-inverted, empty emptymode, grouped by abstract instead of tag over all periods. A
        ' NULL explicitmember makes the <> test unknown, so rows without an explicit member are
        ' never removed by this pass or the next.
        mSAFConnect.ExecuteSQL(SQLStmt2, SQLExecuteEnum.safSQLReply)

        SQLStmt2 = "delete x from tmp_xbrl x" _
            & " where (cast(x.[value] as nvarchar(255))='0' or cast(x.[value] as nvarchar(255))='0.00') and x.datatype in('xbrli:monetaryItemType', 'xbrli:decimalItemType','xbrli:sharesItemType','xbrli:integerItemType', 'xbrli:nonNegativeIntegerItemType')" _
            & " and x.abstract is not null and x.inverted=0 and x.emptymode='P'" _
                & " and x.explicitmember<>'et-gaap:AllocationByRemainingMaturityDimension'" _
                & " and not exists" _
                & " ( select *" _
                    & " from tmp_xbrl a" _
                    & " Where 1 = 1" _
                    & " and x.abstract=a.abstract" _
                    & " and x.code=a.code" _
                    & " and x.begindate=a.begindate" _
                    & " and x.enddate=a.enddate" _
                    & " and not (cast(a.[value] as nvarchar(255))='0' or cast(a.[value] as nvarchar(255))='0.00')" _
                    & " and isnull(x.explicitmember,'')=isnull(a.explicitmember,'')" _
                    & " and isnull(x.typedmember,'')=isnull(a.typedmember,'')" _
                    & " and isnull(x.hypercube,'')=isnull(a.hypercube,'')" _
                    & " and isnull(x.lisareaid,'')=isnull(a.lisareaid,'')" _
                    & " and a.datatype in('xbrli:integerItemType', 'xbrli:nonNegativeIntegerItemType','xbrli:monetaryItemType', 'xbrli:decimalItemType','xbrli:sharesItemType')" _
                & ")"
        ' Non-inverted, emptymode P, grouped by abstract and the same begin and end dates, with
        ' the same maturity-dimension exclusion.
        mSAFConnect.ExecuteSQL(SQLStmt2, SQLExecuteEnum.safSQLReply)

        'Table data. inverted. abstract is NOT null.
        SQLStmt2 = "delete x from tmp_xbrl x " _
                & " where (cast(x.[value] as nvarchar(255))='0' or cast(x.[value] as nvarchar(255))='0.00') and x.datatype in('xbrli:monetaryItemType', 'xbrli:decimalItemType','xbrli:sharesItemType','xbrli:integerItemType', 'xbrli:nonNegativeIntegerItemType')" _
                & " and x.abstract is not null and x.inverted=1 and x.emptymode=''" _
                & " and not exists" _
                & " ( select *" _
                    & " from tmp_xbrl a" _
                    & " Where 1 = 1" _
                    & " and x.abstract=a.abstract" _
                    & " and x.code=a.code" _
                    & " and x.begindate=a.begindate" _
                    & " and x.enddate=a.enddate" _
                    & " and not (cast(a.[value] as nvarchar(255))='0' or cast(a.[value] as nvarchar(255))='0.00')" _
                    & " and isnull(x.explicitmember,'')=isnull(a.explicitmember,'')" _
                    & " and isnull(x.typedmember,'')=isnull(a.typedmember,'')" _
                    & " and isnull(x.hypercube,'')=isnull(a.hypercube,'')" _
                    & " and isnull(x.hypercubename,'')=isnull(a.hypercubename,'')" _
                    & " and isnull(x.lisareaid,'')=isnull(a.lisareaid,'')" _
                    & " and a.datatype in('xbrli:integerItemType', 'xbrli:nonNegativeIntegerItemType','xbrli:monetaryItemType', 'xbrli:decimalItemType','xbrli:sharesItemType')" _
                & ")"
        ' Inverted rows, empty emptymode: grouped by abstract, code and the same period.
        mSAFConnect.ExecuteSQL(SQLStmt2, SQLExecuteEnum.safSQLReply)

        SQLStmt2 = "delete x from tmp_xbrl x" _
            & " where (cast(x.[value] as nvarchar(255))='0' or cast(x.[value] as nvarchar(255))='0.00') and x.datatype in('xbrli:monetaryItemType', 'xbrli:decimalItemType','xbrli:sharesItemType','xbrli:integerItemType', 'xbrli:nonNegativeIntegerItemType')" _
            & " and x.abstract is not null and x.inverted=1 and x.emptymode='P'" _
                & " and not exists" _
                & " ( select *" _
                    & " from tmp_xbrl a" _
                    & " Where 1 = 1" _
                    & " and x.abstract=a.abstract" _
                    & " and x.code=a.code" _
                    & " and not (cast(a.[value] as nvarchar(255))='0' or cast(a.[value] as nvarchar(255))='0.00')" _
                    & " and isnull(x.explicitmember,'')=isnull(a.explicitmember,'')" _
                    & " and isnull(x.typedmember,'')=isnull(a.typedmember,'')" _
                    & " and isnull(x.hypercube,'')=isnull(a.hypercube,'')" _
                    & " and isnull(x.hypercubename,'')=isnull(a.hypercubename,'')" _
                    & " and isnull(x.lisareaid,'')=isnull(a.lisareaid,'')" _
                    & " and a.datatype in('xbrli:integerItemType', 'xbrli:nonNegativeIntegerItemType','xbrli:monetaryItemType', 'xbrli:decimalItemType','xbrli:sharesItemType')" _
                & ")"
        ' Inverted rows, emptymode P: grouped by abstract and code over all periods.
        mSAFConnect.ExecuteSQL(SQLStmt2, SQLExecuteEnum.safSQLReply)

        SQLStmt2 = "delete x from tmp_xbrl x" _
            & " where (cast(x.[value] as nvarchar(255))='0' or cast(x.[value] as nvarchar(255))='0.00') and x.datatype in('xbrli:monetaryItemType', 'xbrli:decimalItemType','xbrli:sharesItemType','xbrli:integerItemType', 'xbrli:nonNegativeIntegerItemType')" _
            & " and x.abstract is not null and x.inverted=1 and x.emptymode=''" _
                & " and not exists" _
                & " ( select *" _
                    & " from tmp_xbrl a" _
                    & " Where 1 = 1" _
                    & " and x.tag=a.tag" _
                    & " and x.code=a.code" _
                    & " and not (cast(a.[value] as nvarchar(255))='0' or cast(a.[value] as nvarchar(255))='0.00')" _
                    & " and isnull(x.explicitmember,'')=isnull(a.explicitmember,'')" _
                    & " and isnull(x.typedmember,'')=isnull(a.typedmember,'')" _
                    & " and isnull(x.hypercube,'')=isnull(a.hypercube,'')" _
                    & " and isnull(x.hypercubename,'')=isnull(a.hypercubename,'')" _
                    & " and isnull(x.lisareaid,'')=isnull(a.lisareaid,'')" _
                    & " and a.datatype in('xbrli:integerItemType', 'xbrli:nonNegativeIntegerItemType','xbrli:monetaryItemType', 'xbrli:decimalItemType','xbrli:sharesItemType')" _
                & ")"
        ' Inverted rows, empty emptymode: grouped by tag and code over all periods.
        mSAFConnect.ExecuteSQL(SQLStmt2, SQLExecuteEnum.safSQLReply)

        SQLStmt2 = "delete x from tmp_xbrl x" _
            & " where (cast(x.[value] as nvarchar(255))='0' or cast(x.[value] as nvarchar(255))='0.00') and x.datatype in('xbrli:monetaryItemType', 'xbrli:decimalItemType','xbrli:sharesItemType','xbrli:integerItemType', 'xbrli:nonNegativeIntegerItemType')" _
            & " and x.abstract is not null and x.inverted=1 and x.emptymode='P'" _
                & " and not exists" _
                & " ( select *" _
                    & " from tmp_xbrl a" _
                    & " Where 1 = 1" _
                    & " and x.tag=a.tag" _
                    & " and x.code=a.code" _
                    & " and x.begindate=a.begindate" _
                    & " and x.enddate=a.enddate" _
                    & " and not (cast(a.[value] as nvarchar(255))='0' or cast(a.[value] as nvarchar(255))='0.00')" _
                    & " and isnull(x.explicitmember,'')=isnull(a.explicitmember,'')" _
                    & " and isnull(x.typedmember,'')=isnull(a.typedmember,'')" _
                    & " and isnull(x.hypercube,'')=isnull(a.hypercube,'')" _
                    & " and isnull(x.hypercubename,'')=isnull(a.hypercubename,'')" _
                    & " and isnull(x.lisareaid,'')=isnull(a.lisareaid,'')" _
                    & " and a.datatype in('xbrli:integerItemType', 'xbrli:nonNegativeIntegerItemType','xbrli:monetaryItemType', 'xbrli:decimalItemType','xbrli:sharesItemType')" _
                & ")"
        ' Inverted rows, emptymode P: grouped by tag, code and the same period.
        mSAFConnect.ExecuteSQL(SQLStmt2, SQLExecuteEnum.safSQLReply)


        'Instances with no tuple name which should have. 
        SQLStmt2 = "delete x from tmp_xbrl x" _
            & " where x.lisareaid is not null" _
            & " and tuplename<>'et-gaap:AccountingPoliciesAssetsGroupUsefulLifeTuple'" _
            & " and not exists (" _
                & " select * from tmp_xbrl a where a.lisareaid=x.lisareaid" _
                & " and a.datatype in('xbrli:integerItemType', 'xbrli:nonNegativeIntegerItemType','xbrli:monetaryItemType', 'xbrli:decimalItemType','xbrli:sharesItemType')" _
            & ")"
        mSAFConnect.ExecuteSQL(SQLStmt2, SQLExecuteEnum.safSQLReply)

        SQLStmt2 = "delete from tmp_xbrl where cast([value] as nvarchar(4000))='' and datatype not in('xbrli:integerItemType', 'xbrli:nonNegativeIntegerItemType','xbrli:monetaryItemType', 'xbrli:decimalItemType','xbrli:sharesItemType')"
        ' Non-numeric rows whose text is empty are dropped, so no empty text facts reach the
        ' instance.
        mSAFConnect.ExecuteSQL(SQLStmt2, SQLExecuteEnum.safSQLReply)
        ' Reached only when every statement ran without raising an error; the error path returns
        ' the default False.
        InsertDataIntoTable = True

        Exit Function
ErrHandler:
        ' Shows the SQL error text. The function then returns False, and ExportData stops without
        ' a further message.
        mCallback.MsgBox(2, "SQL query error" & vbNewLine & Err.Description, MsgBoxStyleEnum.vbOKOnly, "", "", 0)
    End Function

    ''' <summary>
    ''' Gives each distinct combination of abstract, dates, period type and dimension columns a
    ''' context id in tmp_XBRL. Four filtered passes over one recordset assign I1.., D1.., HE1.. and
    ''' HT1.., with numbering restarting at 1 for each prefix, so two instant combinations become I1
    ''' and I2. Combinations that match none of the four filters keep a NULL context. ExportData
    ''' later relies on the H and T letters to build scenarios.
    ''' </summary>
    Private Function EnumerateContexts() As Boolean
        Dim SQLStmt As String
        Dim NewContext As String
        Dim lCntr As Integer
        Dim tmpsf As ISAFObject

        On Error GoTo ErrHandler

        SQLStmt = "select distinct abstract,begindate,enddate,periodtype,explicitmember,typedmember,hypercube,hypercubename from tmp_xbrl"

        tmpsf = mSAFConnect.Parent.InitObject(SQLStmt, "", "", "", SAFRecordSetType.safReadOnly)

        mCallback.Notify(1, enuSAFNotifies.safNotifyForward, SStr(safStrings.str_EnumeratingContexts), 1)
        ' The progress maximum is the number of distinct combinations plus one; each assigned
        ' context advances it by one step.
        mCallback.Notify(1, enuSAFNotifies.safNotifyMax, "", tmpsf.Count + 1)

        SQLStmt = "abstract is null and periodtype='I' and explicitmember is null and typedmember is null and hypercube is null and hypercubename is null"

        ' The recordset's Filter narrows the same result set for each pass, and FirstRec moves
        ' back to its first match.
        tmpsf.Filter = SQLStmt
        tmpsf.FirstRec()
        lCntr = 1

        Do While Not tmpsf.EOF
            NewContext = "I" & lCntr
            ' Each update matches rows on every combination column, with NULL treated as an empty
            ' string on both sides and single quotes doubled, so every row of the combination gets
            ' the same id. The dates are compared directly as literals built by SQLDate.
            SQLStmt = "update tmp_xbrl set context='" & NewContext _
            & "' where isnull(abstract,'')='" & Replace(tmpsf("abstract"), "'", "''") _
            & "' and begindate=" & SQLDate(tmpsf("begindate"), False, True) _
            & " and enddate=" & SQLDate(tmpsf("enddate"), False, True) _
            & " and periodtype='" & Replace(tmpsf("periodtype"), "'", "''") _
            & "' and isnull(explicitmember,'')='" & Replace(tmpsf("explicitmember"), "'", "''") _
            & "' and isnull(typedmember,'')='" & Replace(tmpsf("typedmember"), "'", "''") _
            & "' and isnull(hypercube,'')='" & Replace(tmpsf("hypercube"), "'", "''") _
            & "' and isnull(hypercubename,'')='" & Replace(tmpsf("hypercubename"), "'", "''") & "'"

            mSAFConnect.ExecuteSQL(SQLStmt, SQLExecuteEnum.safSQLReply)
            lCntr = lCntr + 1
            tmpsf.NextRec()
            mCallback.Notify(1, enuSAFNotifies.safNotifyStep, "", Nothing)
        Loop
        ' Duration combinations without an abstract or dimensions get D-numbered ids.
        SQLStmt = "abstract is null and periodtype='D' and explicitmember is null and typedmember is null and hypercube is null and hypercubename is null"
        tmpsf.Filter = SQLStmt
        tmpsf.FirstRec()
        lCntr = 1
        Do While Not tmpsf.EOF
            NewContext = "D" & lCntr
            SQLStmt = "update tmp_xbrl set context='" & NewContext _
            & "' where isnull(abstract,'')='" & Replace(tmpsf("abstract"), "'", "''") _
            & "' and begindate=" & SQLDate(tmpsf("begindate"), False, True) _
            & " and enddate=" & SQLDate(tmpsf("enddate"), False, True) _
            & " and periodtype='" & Replace(tmpsf("periodtype"), "'", "''") _
            & "' and isnull(explicitmember,'')='" & Replace(tmpsf("explicitmember"), "'", "''") _
            & "' and isnull(typedmember,'')='" & Replace(tmpsf("typedmember"), "'", "''") _
            & "' and isnull(hypercube,'')='" & Replace(tmpsf("hypercube"), "'", "''") _
            & "' and isnull(hypercubename,'')='" & Replace(tmpsf("hypercubename"), "'", "''") & "'"

            mSAFConnect.ExecuteSQL(SQLStmt, SQLExecuteEnum.safSQLReply)
            lCntr = lCntr + 1
            tmpsf.NextRec()
            mCallback.Notify(1, enuSAFNotifies.safNotifyStep, "", Nothing)
        Loop
        ' HE: an abstract and an explicit member but no typed member or hypercube. ExportData
        ' writes an explicitMember scenario for these.
        SQLStmt = "abstract is not null and explicitmember is not null and typedmember is null and hypercube is null and hypercubename is null"
        tmpsf.Filter = SQLStmt
        tmpsf.FirstRec()
        lCntr = 1
        Do While Not tmpsf.EOF
            NewContext = "HE" & lCntr
            SQLStmt = "update tmp_xbrl set context='" & NewContext _
            & "' where isnull(abstract,'')='" & Replace(tmpsf("abstract"), "'", "''") _
            & "' and begindate=" & SQLDate(tmpsf("begindate"), False, True) _
            & " and enddate=" & SQLDate(tmpsf("enddate"), False, True) _
            & " and periodtype='" & Replace(tmpsf("periodtype"), "'", "''") _
            & "' and isnull(explicitmember,'')='" & Replace(tmpsf("explicitmember"), "'", "''") _
            & "' and isnull(typedmember,'')='" & Replace(tmpsf("typedmember"), "'", "''") _
            & "' and isnull(hypercube,'')='" & Replace(tmpsf("hypercube"), "'", "''") _
            & "' and isnull(hypercubename,'')='" & Replace(tmpsf("hypercubename"), "'", "''") & "'"

            mSAFConnect.ExecuteSQL(SQLStmt, SQLExecuteEnum.safSQLReply)
            lCntr = lCntr + 1
            tmpsf.NextRec()
            mCallback.Notify(1, enuSAFNotifies.safNotifyStep, "", Nothing)
        Loop

        ' HT: every dimension column is set. ExportData adds a typedMember under the explicit
        ' member for these, chosen by the T in the second character.
        SQLStmt = "abstract is not null and explicitmember is not null and typedmember is not null and hypercube is not null and hypercubename is not null"
        tmpsf.Filter = SQLStmt
        tmpsf.FirstRec()
        lCntr = 1
        Do While Not tmpsf.EOF
            NewContext = "HT" & lCntr
            SQLStmt = "update tmp_xbrl set context='" & NewContext _
            & "' where isnull(abstract,'')='" & Replace(tmpsf("abstract"), "'", "''") _
            & "' and begindate=" & SQLDate(tmpsf("begindate"), False, True) _
            & " and enddate=" & SQLDate(tmpsf("enddate"), False, True) _
            & " and periodtype='" & Replace(tmpsf("periodtype"), "'", "''") _
            & "' and isnull(explicitmember,'')='" & Replace(tmpsf("explicitmember"), "'", "''") _
            & "' and isnull(typedmember,'')='" & Replace(tmpsf("typedmember"), "'", "''") _
            & "' and isnull(hypercube,'')='" & Replace(tmpsf("hypercube"), "'", "''") _
            & "' and isnull(hypercubename,'')='" & Replace(tmpsf("hypercubename"), "'", "''") & "'"

            mSAFConnect.ExecuteSQL(SQLStmt, SQLExecuteEnum.safSQLReply)
            lCntr = lCntr + 1
            tmpsf.NextRec()
            mCallback.Notify(1, enuSAFNotifies.safNotifyStep, "", Nothing)
        Loop

        ' Reached only when every update succeeded; the error path shows the SQL message and
        ' returns False.
        EnumerateContexts = True


        Exit Function
ErrHandler:
        mCallback.MsgBox(2, "SQL query error" & vbNewLine & Err.Description, MsgBoxStyleEnum.vbOKOnly, "", "", 0)
    End Function

    ''' <summary>
    ''' Appends each schema validation message on a new line with an ERROR: or WARNING: label.
    ''' ExportData treats any collected text as failure, whatever its severity.
    ''' </summary>
    Private Sub ValidationEventHandler(ByVal sender As Object, _
                        ByVal e As System.Xml.Schema.ValidationEventArgs)

        If e.Severity = XmlSeverityType.Error Then
            xmlValidationErrors = xmlValidationErrors & vbNewLine & "ERROR:" & e.Message

        ElseIf e.Severity = XmlSeverityType.Warning Then
            xmlValidationErrors = xmlValidationErrors & vbNewLine & "WARNING:" & e.Message

        End If

    End Sub


    ''' <summary>
    ''' Stores the exception type and message of a zip error; a later error overwrites an earlier
    ''' one, so only the last is shown.
    ''' </summary>
    Private Sub mZip_ZipError(sender As Object, e As ZipErrorEventArgs) Handles mZip.ZipError

        If Not e.Exception Is Nothing Then
            g_ZipError = e.Exception.GetType().Name & vbNewLine & e.Exception.Message
        End If
    End Sub


    ''' <summary>
    ''' Import is not supported: the body is empty, so the call does nothing and returns Nothing.
    ''' </summary>
    Public Function ImportData(ByVal SAFConnect As ISAFConnect, ByVal FileName As String) As Object Implements ISAFImportExportNET.ImportData

    End Function
    ''' <summary>
    ''' The empty mask matches the empty ImportData: this plugin offers no import file type.
    ''' </summary>
    Public ReadOnly Property ImportFileMask As String Implements ISAFImportExportNET.ImportFileMask
        Get
            Return ""
        End Get
    End Property
    ''' <summary>
    ''' Auto-implemented plugin properties; this class stores them but never reads them.
    ''' </summary>
    Public Property IsNETPlugin As Boolean Implements ISAFPlugin.IsNETPlugin
    Public Property Mode As String Implements ISAFPlugin.Mode
End Class
