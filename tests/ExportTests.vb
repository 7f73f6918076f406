''' <summary>
''' Runs the FPExp export end to end against TestHost's sample database and checks what it leaves
''' behind: a plain XBRL instance when AllRoles.xsd is absent, a zip of instance, trimmed schema and
''' notes when it is present, and refusals that write no report. Each test builds a fresh TestHost,
''' may change its database or schema, calls Export, then reads Messages and the files in
''' Host.Folder. The helpers find facts by local name, find a fact's context through contextRef, and
''' read a zip entry as text. AllRoles.xsd is one file shared by every TestHost, so these tests
''' depend on xUnit running a class's tests one at a time.
''' </summary>
Public Class ExportTests

    Private Shared ReadOnly Xbrli As XNamespace = "http://www.xbrl.org/2003/instance"
    Private Shared ReadOnly Xbrldi As XNamespace = "http://xbrl.org/2006/xbrldi"

    ''' <summary>The context that the fact refers to.</summary>
    Private Shared Function ContextOf(ByVal Fact As XElement) As XElement
        ' Single throws when no context, or more than one, carries the fact's contextRef, so a
        ' dangling or duplicated id fails the test here.
        Return Fact.Document.Root.Elements(Xbrli + "context").Single(Function(Context) Context.@id = Fact.@contextRef)
    End Function

    Private Shared Function Facts(ByVal Instance As XDocument, ByVal Name As String) As IEnumerable(Of XElement)
        ' Matching by local name at any depth finds facts in any namespace and inside tuples too,
        ' such as the children of LoanTuple.
        Return Instance.Descendants().Where(Function(Element) Element.Name.LocalName = Name)
    End Function

    ''' <summary>
    ''' ZipArchive.GetEntry returns Nothing for a missing entry, so a missing name fails with a null
    ''' reference on Open rather than with an assertion.
    ''' </summary>
    Private Shared Function Entry(ByVal Zip As ZipArchive, ByVal Name As String) As String
        Using Reader As New StreamReader(Zip.GetEntry(Name).Open())
            Return Reader.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' A non-packaged TestHost has deleted AllRoles.xsd, so the export writes report.xbrl beside
    ''' the requested report.zip path and no zip.
    ''' </summary>
    <Fact>
    Public Sub PlainExportWritesContextsUnitFactsAndTuples()
        Using Host As New TestHost
            Host.Export()
            Assert.Equal({"Data export finished"}, Host.Messages)
            Assert.False(File.Exists(Host.FilePath("report.zip")))
            Dim Instance As XDocument = XDocument.Load(Host.FilePath("report.xbrl"))
            ' The ids are sorted before comparing, so only the set of eight contexts counts, not
            ' their order in the file.
            Assert.Equal({"D1", "D2", "HE1", "HE2", "HE3", "HT1", "I1", "I2"}, Instance.Root.Elements(Xbrli + "context").Select(Function(Context) Context.@id).OrderBy(Function(Id) Id))
            Assert.Equal("iso4217:EUR", Instance.Root.Element(Xbrli + "unit").Value)

            ' 1234.56 is rounded; a monetary fact has decimals and the unit, shares only decimals.
            Dim Cash As XElement = Facts(Instance, "Cash").Single(Function(Fact) Fact.Value = "1235")
            Assert.Equal({"0", "valuuta"}, {Cash.@decimals, Cash.@unitRef})
            Assert.Equal("2018-12-31", ContextOf(Cash).Descendants(Xbrli + "instant").Single().Value)
            ' First is used because NumberOfShares may appear in more than one context; only its
            ' decimals and the absent unitRef are checked.
            Dim Shares As XElement = Facts(Instance, "NumberOfShares").First()
            Assert.Equal({"0", Nothing}, {Shares.@decimals, Shares.@unitRef})
            ' A text fact carries no decimals, and its context is a duration whose elements ending
            ' in Date read start then end in document order.
            Dim Activity As XElement = Facts(Instance, "EntityActivity").Single()
            Assert.Equal({"Retail trade", Nothing}, {Activity.Value, Activity.@decimals})
            Assert.Equal({"2018-01-01", "2018-12-31"}, ContextOf(Activity).Descendants().Where(Function(Element) Element.Name.LocalName.EndsWith("Date")).Select(Function(Element) Element.Value))

            ' Equity appears in several contexts; the one with value 2500 must carry exactly one
            ' explicit dimension member and no typed member.
            Dim Equity As XElement = ContextOf(Facts(Instance, "Equity").Single(Function(Fact) Fact.Value = "2500"))
            Assert.Equal("et-gaap:ShareCapitalMember", Equity.Descendants(Xbrldi + "explicitMember").Single().Value)
            Assert.Equal("et-gaap:ComponentsOfEquityAxis", Equity.Descendants(Xbrldi + "explicitMember").Single().@dimension)
            Assert.Empty(Equity.Descendants(Xbrldi + "typedMember"))
            Dim Typed As XElement = ContextOf(Facts(Instance, "RelatedPartyReceivables").Single()).Descendants(Xbrldi + "typedMember").Single()
            ' The typed member holds a single child element whose local name and text name the
            ' related party.
            Assert.Equal({"et-gaap:RelatedPartyAxis", "RelatedPartyName", "Parent Company Ltd"}, {Typed.@dimension, Typed.Elements().Single().Name.LocalName, Typed.Value})

            Dim Tuple As XElement = Facts(Instance, "LoanTuple").Single()
            ' The tuple's children are compared in document order, so reordering them in the
            ' output fails this check.
            Assert.Equal({"Bank AS", "15000"}, Tuple.Elements().Select(Function(Fact) Fact.Value))
            ' Zeros go unless a non-zero fact stands beside them.
            Assert.Empty(Facts(Instance, "Receivables"))
            ' Inventories keeps its zero because a non-zero fact of the same name stands beside
            ' it, unlike Receivables above.
            Assert.Equal({"0", "500"}, Facts(Instance, "Inventories").Select(Function(Fact) Fact.Value).OrderBy(Function(Value) Value))
        End Using
    End Sub

    ''' <summary>
    ''' With AllRoles.xsd in place the export packs everything into report.zip, so the folder must
    ''' hold only the database and the zip.
    ''' </summary>
    <Fact>
    Public Sub PackagedExportZipsTrimmedSchemaNotesAndInstance()
        Using Host As New TestHost(Packaged:=True)
            Host.Export()
            Assert.Equal({"Data export finished"}, Host.Messages)
            Assert.Equal({"company.db", "report.zip"}, Directory.GetFiles(Host.Folder).Select(Function(Name) Path.GetFileName(Name)).OrderBy(Function(Name) Name))
            Using Zip As ZipArchive = ZipFile.OpenRead(Host.FilePath("report.zip"))
                Assert.Equal({"report.xbrl", "report.xml", "report.xsd"}, Zip.Entries.Select(Function(Item) Item.FullName).OrderBy(Function(Name) Name))
                ' The instance points at report.xsd by its bare name, so the reference resolves
                ' inside the zip.
                Assert.Contains("<link:schemaRef xlink:type=""simple"" xlink:href=""report.xsd"" />", Entry(Zip, "report.xbrl"))
                Dim Schema As String = Entry(Zip, "report.xsd")
                Assert.Contains("et-gaap/role-707000/pre_role-707010.xml", Schema)
                Assert.Contains("http://xbrl.eesti.ee/role/et-gaap/role-707000", Schema)
                Assert.Contains("et-gaap/lab-et.xml", Schema)
                ' The schema keeps the role files of roles that carry data and drops the others,
                ' role-240000 among them.
                Assert.DoesNotContain("role-240000", Schema)

                ' Each child of the notes root becomes a map from its children's local names to
                ' their text; ToDictionary throws if a note repeats a child name.
                Dim Notes = XDocument.Parse(Entry(Zip, "report.xml")).Root.Elements().Select(Function(Note) Note.Elements().ToDictionary(Function(Item) Item.Name.LocalName, Function(Item) Item.Value)).ToList()
                Dim Cash = Notes.Single(Function(Note) Note.ContainsKey("ElementName") AndAlso Note("ElementName") = "Cash")
                Assert.Equal({"http://xbrl.eesti.ee/role/et-gaap/role-210000", "0", "2"}, {Cash("RoleUri"), Cash("PeriodNdx"), Cash("Value")})
                ' Exactly one note is a tuple row; it names the tuple and its row number instead
                ' of an element.
                Dim Loan = Notes.Single(Function(Note) Note.ContainsKey("TupleName"))
                Assert.Equal({"LoanTuple", "1", "4"}, {Loan("TupleName"), Loan("TupleRow"), Loan("Value")})
                ' The current year's end gives 0, the previous year's 1, any other end 2.
                Assert.Equal({"0", "1", "2"}, Notes.Where(Function(Note) Note.ContainsKey("ElementName") AndAlso Note("ElementName") = "Equity").Select(Function(Note) Note("PeriodNdx")).OrderBy(Function(Ndx) Ndx))
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The exported Cash value is numeric, so once the imported taxonomy schema demands a date the
    ''' instance fails validation and no zip is written.
    ''' </summary>
    <Fact>
    Public Sub PackagedExportRefusesAnInstanceThatItsSchemaRejects()
        Using Host As New TestHost(Packaged:=True)
            ' AllRoles.xsd imports a taxonomy schema that gives Cash a date type.
            File.WriteAllText(Host.FilePath("cor.xsd"), "<xs:schema xmlns:xs=""http://www.w3.org/2001/XMLSchema"" targetNamespace=""http://xbrl.eesti.ee/taxonomy/et-gaap_2018-01-01/""><xs:element name=""Cash"" type=""xs:date""/></xs:schema>")
            ' This edits the copy of AllRoles.xsd beside the executable; Dispose deletes it and
            ' the next packaged TestHost copies a fresh one.
            File.WriteAllText(TestHost.AllRoles, File.ReadAllText(TestHost.AllRoles).Replace("http://xbrl.eesti.ee/taxonomy/et-gaap_2018-01-01/et-gaap-cor_2018-01-01.xsd", New Uri(Host.FilePath("cor.xsd")).AbsoluteUri))
            Host.Export()
            ' Assert.Single also fails if the finish notice follows the error.
            Assert.Contains("Invalid XML structure!", Assert.Single(Host.Messages))
            Assert.False(File.Exists(Host.FilePath("report.zip")))
        End Using
    End Sub

    ''' <summary>
    ''' TestHost answers the Yes/No overwrite question with Answer, set to safNo here.
    ''' </summary>
    <Fact>
    Public Sub AnsweringNoToTheOverwriteQuestionKeepsTheFile()
        Using Host As New TestHost
            File.WriteAllText(Host.FilePath("report.zip"), "old")
            Host.Answer = SAFMsgBoxResult.safNo
            Host.Export()
            ' The expected path uses backslashes because TestHost hands the plug-in its path that
            ' way.
            Assert.Equal({"File " & Host.FilePath("report.zip").Replace("/", "\") & " already exists. Overwrite?"}, Host.Messages)
            Assert.Equal("old", File.ReadAllText(Host.FilePath("report.zip")))
            ' Declining stops the export before anything is written, so the old zip stays and no
            ' instance appears.
            Assert.False(File.Exists(Host.FilePath("report.xbrl")))
        End Using
    End Sub

    ''' <summary>
    ''' Each row changes the sample database, exports in the given language and expects one message
    ''' containing Expected and no report.xbrl. Values is a ParamArray, so the drop table row runs
    ''' its statement with no parameters. The GRCompany rows show the same refusal in English and in
    ''' Estonian.
    ''' </summary>
    <Theory>
    <InlineData(True, SAFLanguageEnum.lngEnglish, "No data to export", "update frdescription set include=?", 0)>
    <InlineData(False, SAFLanguageEnum.lngEnglish, "Owner data missing!", "delete from safoption where name=?", "GRCompany")>
    <InlineData(False, SAFLanguageEnum.saflngEST, "Omafirma andmed puudu!", "delete from safoption where name=?", "GRCompany")>
    <InlineData(False, SAFLanguageEnum.lngEnglish, "1234567890123456 - Registration code is longer than 15 characters", "update grcompany set regno=?", "1234567890123456")>
    <InlineData(False, SAFLanguageEnum.lngEnglish, "SQL query error", "drop table fpreportcustomrow")>
    Public Sub RefusesWithItsMessageInTheChosenLanguage(ByVal Packaged As Boolean, ByVal Language As SAFLanguageEnum, ByVal Expected As String, ByVal Change As String, ByVal ParamArray Values() As Object)
        Using Host As New TestHost(Packaged)
            Host.Database.Execute(Change, Values)
            Host.Export(Language)
            Assert.Contains(Expected, Assert.Single(Host.Messages))
            Assert.False(File.Exists(Host.FilePath("report.xbrl")))
        End Using
    End Sub

    ''' <summary>
    ''' The company type and the two options pick the roles: with type 1, Decision Profit gives role
    ''' 703030 and Proposal Loss gives 702040, and all six other roles must be absent. A Nothing
    ''' type is stored as NULL, since SqliteConnect maps Nothing to DBNull.
    ''' </summary>
    <Theory>
    <InlineData("1", "Profit", "Loss", "703030", "702040")>
    <InlineData("2", "Loss", "Profit", "703020", "702010")>
    <InlineData(Nothing, "Loss", "Profit", "703040", "702030")>
    Public Sub DecisionAndProposalKeepTheRolesOfTheCompanyType(ByVal CompanyType As String, ByVal Decision As String, ByVal Proposal As String, ByVal DecisionRole As String, ByVal ProposalRole As String)
        Using Host As New TestHost(Packaged:=True)
            Host.Database.Execute("update safoption set value=? where name=?", CompanyType, "FRCompanyType")
            Host.Database.Execute("update safoption set value=? where name=?", Decision, "ProfitLossSharingDecision")
            Host.Database.Execute("update safoption set value=? where name=?", Proposal, "ProfitLossAllocationProposal")
            Host.Export()
            Using Zip As ZipArchive = ZipFile.OpenRead(Host.FilePath("report.zip"))
                Dim Schema As String = Entry(Zip, "report.xsd")
                For Each Role As String In {"702010", "702020", "702030", "702040", "703010", "703020", "703030", "703040"}
                    ' Expected presence is compared with actual, so both a missing chosen role and
                    ' an extra unchosen one fail.
                    Assert.Equal(Role = DecisionRole OrElse Role = ProposalRole, Schema.Contains("pre_role-" & Role))
                Next
            End Using
        End Using
    End Sub

End Class
