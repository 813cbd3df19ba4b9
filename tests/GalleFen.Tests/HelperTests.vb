Imports GalleFen.EldeNix.Security

' The rules and helpers that the remote jobs rest on: the validation list, the password cipher,
' SmartLib's table helpers and the updater's command line.
Public Class HelperTests

    <Fact>
    Public Sub ErrorListRulesAddTheirMessages()
        ' Each Add rule returns True only when the value breaks it, and only then adds a message,
        ' so the Text checked below holds just the True calls' messages, in call order.
        Dim errors As New EldeNixErrMsgList
        ' DBNull.Value counts as empty, while " x " passes because it has a non-blank character.
        Assert.True(errors.AddNotEmpty(DBNull.Value, "Code"))
        Assert.False(errors.AddNotEmpty(" x ", "Code"))
        ' With the extra False argument, 10 at the upper bound fails and the message shows > and
        ' <; without it, the same 10 passes.
        Assert.True(errors.AddNotInRange(10D, 1D, 10D, False, "Qty"))
        Assert.False(errors.AddNotInRange(10D, 1D, 10D, "Qty"))
        ' The list can be one semicolon-separated string whose entries carry " -- " text after the
        ' code, and "B" still matches the "B" entry.
        Assert.False(errors.AddNotInList("B", "Kind", "A -- first;B -- second"))
        Assert.True(errors.AddNotInList("C", "Kind", "A", "B"))
        Assert.True(errors.AddNotWholeNumber(1.5D, "Count"))
        ' Equal dates break this rule and add the Expiry/News message, while a DBNull second date
        ' adds nothing.
        Assert.True(errors.AddDateIsLessThanOrEqualTo(#2024-03-01#, #2024-03-01#))
        Assert.False(errors.AddDateIsLessThanOrEqualTo(#2024-03-01#, DBNull.Value))
        ' 2024 is a leap year, so 28 February is not the month end and 29 February is.
        Assert.True(errors.AddDateNotEom(#2024-02-28#, "Closing"))
        Assert.False(errors.AddDateNotEom(#2024-02-29#, "Closing"))
        ' Messages are joined with vbLf; the not-in-list message spans four lines: the heading, a
        ' blank line, then each allowed value indented by two spaces.
        Assert.Equal(String.Join(vbLf,
            "Code required for entry.",
            "Qty must within the range of > 1 and < 10",
            "Kind not in the list", "", "  A", "  B",
            "Count must be whole number.",
            "Expiry Date cannot equals to or earlier than the News Date.",
            "Closing not enf of the month"), errors.Text)
        Dim text = errors.Text
        ' Assigning the read Text back must leave it unchanged, so a list can be saved and
        ' restored through Text.
        errors.Text = text
        Assert.Equal(text, errors.Text)
    End Sub

    <Fact>
    Public Sub ThrowIfHasErrorThrowsOnlyWhenAskedAndWhenThereAreErrors()
        Dim errors As New EldeNixErrMsgList
        ' An empty list neither throws nor reports errors, even when asked to throw.
        Assert.False(errors.ThrowIfHasError(True))
        errors.AddFmt("{0} is {1}", "Code", "missing")
        Assert.True(errors.ThrowIfHasError(False))
        ' With True and errors present, a plain Exception is thrown whose message is the list's
        ' Text.
        Assert.Equal("Code is missing", Assert.Throws(Of Exception)(Function() errors.ThrowIfHasError(True)).Message)
        Dim given As New InvalidOperationException("given")
        ' A given exception is rethrown as the same object and also kept in ExceptObject.
        Assert.Same(given, Assert.Throws(Of InvalidOperationException)(Sub() errors.ThrowIfHasError(given)))
        Assert.Same(given, errors.ExceptObject)
    End Sub

    <Fact>
    Public Sub SecurityDecryptsWhatItEncrypted()
        Dim security As New EldeNixSecurity(EldeNixSecureKey.SmartTripleDesKey, EldeNixSecureKey.SmartTripleDesIV)
        Dim encrypted = security.Encrypt("pässword 1")
        Assert.NotEqual("pässword 1", encrypted)
        ' The non-ASCII "ä" must survive the string round trip.
        Assert.Equal("pässword 1", security.Decrypt(encrypted))
        Dim bytes As Byte() = {0, 1, 2, 250, 251, 252, 253, 254, 255}
        ' Nine bytes come back as 16, two 8-byte Triple DES blocks, and decrypting restores the
        ' exact bytes, including 0 and 255.
        Assert.Equal(16, security.Encrypt(bytes).Length)
        Assert.Equal(bytes, security.Decrypt(security.Encrypt(bytes)))
    End Sub

    <Fact>
    Public Sub SmartLibCopiesCaptionsAndTellsChanges()
        Dim source As New DataTable
        source.Columns.Add("Code")
        source.Columns.Add("Extra")
        source.Rows.Add("A", "x")
        Dim destination As New DataTable
        destination.Columns.Add("Code").Caption = "Item code"
        destination.Columns.Add("Own", GetType(Integer)).DefaultValue = 5
        destination.Rows.Add("old", 1)
        SmartLib.DBCopyDataTableToDataTableWithColumnExists(source, destination)
        ' The old row is gone, Extra is dropped, and Own keeps the DefaultValue 5 that NewRow gave
        ' it.
        Assert.Equal({"A", "5"}, destination.Rows.Cast(Of DataRow).Single().ItemArray.Select(Function(v) v.ToString()))
        SmartLib.DBMakeDataTableCaptionAsColumn(destination)
        Assert.Equal("Code", destination.Columns("Code").Caption)

        Dim data As New DataSet
        data.Tables.Add(destination)
        ' The copied row is Added and not yet accepted, so it counts as a change.
        Assert.True(SmartLib.HasChanges(data))
        data.AcceptChanges()
        ' After AcceptChanges, every Original value equals its Current value.
        Assert.False(SmartLib.HasChanges(data))
        destination.Rows(0)("Own") = 6
        Assert.True(SmartLib.HasChanges(data))
        data.AcceptChanges()
        destination.Rows(0).Delete()
        ' HasChanges returns on the Deleted state before it reads the Current version, which a
        ' deleted row does not have.
        Assert.True(SmartLib.HasChanges(data))
        Assert.False(SmartLib.HasChanges(Nothing))

        Assert.Equal("Q", SmartLib.GetSystemObjectType(SmartLib.SystemObjectType.Enquiry))
        ' 9 lies outside the enum and falls to the Case Else "R".
        Assert.Equal("R", SmartLib.GetSystemObjectType(CType(9, SmartLib.SystemObjectType)))
        Assert.Equal("N", SmartLib.ConvertBooleanToYN(False))
    End Sub

    <Fact>
    Public Sub UpdaterCommandNamesTheProgram()
        ' Instance is shared, so this path stays set for later tests until another one overwrites
        ' it.
        SmartUpdaterInfo.Instance.ProgramPath = "/opt/smart/SmartIMSSocket.exe"
        ' The name, version and build are fixed, and only ProgramPath comes from the caller,
        ' echoed as set in semicolon-separated Key=value pairs.
        Assert.Equal("ProgramName=SmartIMSSocket;ProgramVersion=2012.1;ProgramBuild=0001;ProgramPath=/opt/smart/SmartIMSSocket.exe",
                     SmartUpdaterInfo.Instance.getProgramCommand())
    End Sub
End Class
