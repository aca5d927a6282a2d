Imports System.Security.Principal
Imports System.Web
Imports EnterpriseClient.Core
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Meta
Imports Xunit

''' <summary>EnterpriseClient.Core: session, rights, translations, object metadata and error texts.</summary>
Public Class CoreTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test starts from a signed-out session.
    ''' </summary>
    Public Sub New()
        Web.NewSession(Nothing)
    End Sub

    ''' <summary>Runs a statement with @p0, @p1... bound to the values.</summary>
    Private Shared Sub Exec(ByVal sql As String, ByVal ParamArray values As Object())
        DB.DataAccessor.Query(sql, values)
    End Sub

    Private Shared Function NewEmployee() As String
        Dim emp As String = "emp" & Guid.NewGuid().ToString("N")
        Exec("INSERT INTO ""Employees"" VALUES (@p0, 'C1', 'D1', 'P1')", emp)
        Return emp
    End Function

    <Fact>
    Public Sub SessionFollowsTheSignedInEmployee()
        Dim emp As String = NewEmployee()
        ' NewSession hands back the HttpContext, and the test later replaces its User while
        ' keeping the same session.
        Dim ctx As HttpContext = Web.NewSession(emp)
        Dim data As SessionData = SessionData.ActiveInstance
        Assert.True(data.LoggedIn)
        Assert.Equal(emp, data.EmployeeID)
        Assert.Equal(New Object() {"C1", "D1", "P1"}, New Object() {data.SessionFilters("CompanyID"), data.SessionFilters("DivisionID"), data.SessionFilters("DepartmentID")})

        ' The same session with another user that is no employee keeps nothing of the first one.
        ctx.User = New GenericPrincipal(New GenericIdentity("nobody" & emp, "Forms"), New String() {})
        ' ActiveInstance follows the context's current user. A user name with no Employees row
        ' therefore gives a session that is not logged in and has no employee or company filters.
        Assert.False(SessionData.ActiveInstance.LoggedIn)
        Assert.Null(SessionData.ActiveInstance.EmployeeID)
        Assert.False(SessionData.ActiveInstance.SessionFilters.ContainsKey("CompanyID"))

        Web.NewSession(Nothing)
        Assert.False(SessionData.ActiveInstance.LoggedIn)
    End Sub

    <Fact>
    Public Sub AccessFollowsAccessPermissions()
        Dim emp As String = NewEmployee()
        ' The row grants this employee the single object name CoreAllowed. Any other name, such as
        ' CoreForbidden, stays inaccessible.
        Exec("INSERT INTO ""AccessPermissions"" (""EmployeeID"", ""ObjectName"") VALUES (@p0, 'CoreAllowed')", emp)
        Web.NewSession(emp)
        Assert.True(DB.IsAccessible("CoreAllowed"))
        Assert.False(DB.IsAccessible("CoreForbidden"))
        Web.NewSession(Nothing)
        ' Once signed out, even the granted object is refused.
        Assert.False(DB.IsAccessible("CoreAllowed"))
    End Sub

    <Fact>
    Public Sub TranslatorReadsTheLanguagesTexts()
        Dim id As String = "phrase" & Guid.NewGuid().ToString("N")
        Exec("INSERT INTO ""Translations"" VALUES ('de_DE', @p0, 'Hallo')", id)
        Dim tr As ITranslator = DB.DataAccessor.GetTranslator()
        tr.Language = SupportedLanguage.de_DE
        Assert.Equal("Hallo", tr.Translate(id, "Hello"))
        ' For an id with no row in Translations, the text passed in as the default comes back.
        Assert.Equal("Other", tr.Translate(id & "x", "Other"))

        Dim ds As DataSet = TranslatorHelper.CreateTranslationDataset()
        TranslatorHelper.AddPhrase(id, ds)
        TranslatorHelper.AddPhrase(id & "x", ds)
        tr.Translate(ds)
        Assert.Equal("Hallo", TranslatorHelper.Translate(id, ds))
        Assert.Equal(id & "x", TranslatorHelper.Translate(id & "x", ds))

        tr.Language = SupportedLanguage.en_US
        ' With en_US the default text comes back even though a de_DE row exists for the id.
        Assert.Equal("Hello", tr.Translate(id, "Hello"))
    End Sub

    <Fact>
    Public Sub ObjectInfoComesFromTheCatalog()
        ' Eight hex digits are taken from a fresh Guid to give the four tables of this run names
        ' that no other run uses.
        Dim s As String = Guid.NewGuid().ToString("N").Substring(0, 8)
        ' CtHead is the head, and CtLine refers to it by the composite key (CompanyID,
        ' OrderNumber). CtNote refers to CtLine by the full three-column key, and CtLine.ItemID
        ' refers to CtItem by a single column.
        Exec(String.Format("CREATE TABLE ""CtItem{0}"" (""ItemID"" text PRIMARY KEY);" &
            "CREATE TABLE ""CtHead{0}"" (""CompanyID"" text, ""OrderNumber"" integer, PRIMARY KEY (""CompanyID"", ""OrderNumber""));" &
            "CREATE TABLE ""CtLine{0}"" (""CompanyID"" text, ""OrderNumber"" integer, ""LineNumber"" bigint, ""ItemID"" text REFERENCES ""CtItem{0}""," &
            " PRIMARY KEY (""CompanyID"", ""OrderNumber"", ""LineNumber""), FOREIGN KEY (""CompanyID"", ""OrderNumber"") REFERENCES ""CtHead{0}"");" &
            "CREATE TABLE ""CtNote{0}"" (""NoteID"" numeric PRIMARY KEY, ""CompanyID"" text, ""OrderNumber"" integer, ""LineNumber"" bigint," &
            " FOREIGN KEY (""CompanyID"", ""OrderNumber"", ""LineNumber"") REFERENCES ""CtLine{0}"");", s))

        Dim info As ObjectInfo = DB.DataAccessor.GetObjectInfo("CtHead" & s)
        ' The object holds the head and the tables reached downward through foreign keys into
        ' their keys, in the order head, line, note. CtItem is left out; it only shows up as a
        ' lookup of the line.
        Assert.Equal(New String() {"CtHead" & s, "CtLine" & s, "CtNote" & s}, info.Tables.ConvertAll(Function(t) t.Name).ToArray())
        Dim line As TableInfo = info.GetTableInfo("CtLine" & s)
        Assert.Equal(New String() {"CompanyID", "OrderNumber", "LineNumber"}, Array.ConvertAll(line.Key, Function(k) k.Name))
        Assert.Equal(New Type() {GetType(String), GetType(Int32), GetType(Int64)}, Array.ConvertAll(line.Key, Function(k) k.Type))
        Assert.Equal("CtHead" & s, line.ParentTable)
        Assert.Equal(New String() {"CompanyID", "OrderNumber"}, line.ParentColumns)
        Assert.Equal("CtLine" & s, info.GetTableInfo("CtNote" & s).ParentTable)
        Assert.Equal(GetType(Decimal), info.GetTableInfo("CtNote" & s).Key(0).Type)

        Dim lookup As LookupInfo = Assert.Single(line.Lookups)
        ' A lookup is named as the referenced table, then "_Via_", then the referencing column.
        Assert.Equal("CtItem" & s & "_Via_ItemID", lookup.Name)
        Assert.Equal(New String() {"ItemID"}, lookup.TargetColumns)
        ' CtNote's foreign key points at its parent, CtLine, so it counts as the parent link and
        ' not as a lookup.
        Assert.Empty(info.GetTableInfo("CtNote" & s).Lookups)
        ' A second request for the same object gives the same instance, so the catalog is read
        ' once and kept.
        Assert.Same(info, DB.DataAccessor.GetObjectInfo("CtHead" & s))
    End Sub

    <Fact>
    Public Sub ClientErrorShowsTheInnermostMessage()
        Dim ex As New Exception("outer", New InvalidOperationException("middle", New ArgumentException("inner")))
        Assert.Equal("inner", New ClientError(ex).Message)
    End Sub
End Class
