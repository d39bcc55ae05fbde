''' <summary>TenantHelper's tenant-id rules, the winget upgrade table and the helper's argument parsing.</summary>
Public Class TenantHelperTests

    <Fact>
    Public Sub NormalizeTrimsLowercasesAndRejectsOtherCharacters()
        ' Surrounding spaces are trimmed and case is lowered; '_' and '-' are kept.
        Assert.Equal("acme_co-1", TenantHelper.NormalizeTenantId("  Acme_Co-1 "))
        ' An inner space is not an allowed character, so the whole id is rejected, not cleaned.
        Assert.Null(TenantHelper.NormalizeTenantId("acme corp"))
        Assert.Null(TenantHelper.NormalizeTenantId("   "))
        Assert.Null(TenantHelper.NormalizeTenantId(Nothing))
    End Sub

    <Fact>
    Public Sub OverLongInputIsCutTo64BeforeItIsChecked()
        ' The input is 69 characters (60 'a' plus "bcdefghij"). The cut keeps 60 'a' plus "bcde",
        ' which passes the check.
        Dim id = New String("a"c, 60) & "bcdefghij"
        Assert.Equal(id.Substring(0, 64), TenantHelper.NormalizeTenantId(id))
        ' The invalid tail lies past 64 characters and is cut away before the check.
        Assert.Equal(New String("x"c, 64), TenantHelper.NormalizeTenantId(New String("x"c, 64) & "!!"))
        ' A line feed left at the end by the cut is still not one of [a-z0-9_-].
        Assert.Null(TenantHelper.NormalizeTenantId(New String("a"c, 63) & vbLf & "b"))
    End Sub

    <Fact>
    Public Sub InvalidOrMissingIdsFallBackToTheDefaultTenant()
        Assert.True(TenantHelper.IsDefaultTenant(Nothing))
        ' Surrounding spaces and case do not stop "Default" from counting as the default tenant.
        Assert.True(TenantHelper.IsDefaultTenant(" Default "))
        Assert.False(TenantHelper.IsDefaultTenant("acme"))
    End Sub
End Class

Public Class WingetTableTests

    ''' <summary>
    ''' Each cell is padded to a fixed column width, as winget prints its tables, so the Id column
    ''' starts at character 29. TrimEnd drops the padding after the last cell.
    ''' </summary>
    Private Shared Function Row(ParamArray cells As String()) As String
        Dim widths = {29, 24, 10, 10, 6}
        Return String.Concat(cells.Select(Function(c, i) c.PadRight(widths(i)))).TrimEnd()
    End Function

    <Fact>
    Public Sub RowsOfTheFirstTableBecomeWingetUpdates()
        Dim sep = New String("-"c, 79)  ' winget's separator: one unbroken dash line under the header
        ' The second table, after the explicit-targeting notice, must be ignored, so only the
        ' first two rows count.
        Dim output = String.Join(vbCrLf, {
            Row("Name", "Id", "Version", "Available", "Source"), sep,
            Row("Mozilla Firefox (x64 en-US)", "Mozilla.Firefox", "120.0", "121.0", "winget"),
            Row("7-Zip 23.01 (x64)", "7zip.7zip", "23.01", "24.08", "winget"),
            "2 upgrades available.",
            "",
            "The following packages have an upgrade available, but require explicit targeting:",
            Row("Name", "Id", "Version", "Available", "Source"), sep,
            Row("Pinned App", "Pinned.App", "1.0", "2.0", "winget")})

        Dim updates = WindowsUpdateScanner.ParseWingetUpgradeTable(output)

        ' UpdateID is "WINGET::" plus the Id cell, and Title is the Name cell, in table order.
        Assert.Equal("WINGET::Mozilla.Firefox|Mozilla Firefox (x64 en-US);WINGET::7zip.7zip|7-Zip 23.01 (x64)",
                     String.Join(";", updates.Select(Function(u) u.UpdateID & "|" & u.Title)))
    End Sub

    <Fact>
    Public Sub IdColumnIsFoundByItsHeaderAndReadToTheLineEnd()
        ' Id is the last column here, so its start is found from the header and it runs to the end
        ' of the line.
        Dim output = "Name       Version  Id" & vbLf & "---------- -------- ---" & vbLf & "Foo Bar    1.0      Foo.Bar"
        Assert.Equal("WINGET::Foo.Bar", WindowsUpdateScanner.ParseWingetUpgradeTable(output).Single().UpdateID)
    End Sub

    <Fact>
    Public Sub OutputWithoutATableGivesNoUpdates()
        ' Output with no header and dash line yields an empty list, not an error.
        Assert.Empty(WindowsUpdateScanner.ParseWingetUpgradeTable("No installed package found matching input criteria."))
    End Sub
End Class

Public Class VideoEngineArgsTests

    <Fact>
    Public Sub ParseIntFallsBackForMissingOrNonNumericArguments()
        Dim args = {"--videoengine", "12", "abc"}
        ' Index 1 holds "12", which parses. Index 2 holds "abc", and index 3 is past the end; both
        ' fall back to 30.
        Assert.Equal(12, VideoEngineHost.ParseInt(args, 1, 30))
        Assert.Equal(30, VideoEngineHost.ParseInt(args, 2, 30))
        Assert.Equal(30, VideoEngineHost.ParseInt(args, 3, 30))
    End Sub
End Class
