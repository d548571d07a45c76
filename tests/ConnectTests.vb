''' <summary>
''' One test for each thing the add-in does: the add-in loaded from ProcDDL.AddIn by the stand-in
''' of Visual Studio and driven by the user's commands on a file that the test writes.
''' </summary>
Public Class ConnectTests
    ''' <summary>
    ''' The source holds a field, delegate, property, constructor, nested class and overloads, so
    ''' the assertions below can check which declarations the drop-down lists and in what order.
    ''' </summary>
    Private Const sSource As String = "Namespace Outer
    Class Zeta
        Private iCount As Integer
        Delegate Sub Notify()
        Property Size As Integer
        Sub New() : End Sub
        Function Alpha() As Integer : End Function
        Class Inner
            Sub Gamma() : End Sub
        End Class
    End Class
End Namespace
Module Tools
    Sub Beta() : End Sub
    <Obsolete>
    Sub Beta(ByVal i As Integer)
    End Sub
End Module"
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own temporary file and
    ''' host.
    ''' </summary>
    Private ReadOnly sFile As String = Path.GetTempFileName
    Private ReadOnly oHost As Host

    Public Sub New()
        File.WriteAllText(sFile, sSource)
        oHost = New Host(AppDomain.CurrentDomain.BaseDirectory)
        ' Opening the file raises WindowActivated, so each test starts with the code window active
        ' and the drop-down filled.
        oHost.Execute("open " & sFile)
    End Sub

    Private Function fn_Combo() As Ctl
        Return oHost.Items.Find(Function(o) o.Type = MsoControlType.msoControlComboBox)
    End Function

    <Fact>
    Public Sub Loaded_PutsDisabledDropDownRightAfterHelp()
        ' A second host is needed because the constructor's host has already had a window opened.
        Dim oOther As New Host(AppDomain.CurrentDomain.BaseDirectory)
        Assert.Equal({"File", "Edit", "View", "Help", Nothing}, oOther.Items.Select(Function(o) o.Caption))
        Assert.False(oOther.Items(4).Enabled)
        Assert.Equal(300, oOther.Items(4).Width)
        Assert.Equal(70, oOther.Items(4).DropDownLines)
    End Sub

    <Fact>
    Public Sub CodeWindow_ListsProceduresSorted_ToolAndDesignerWindowsEmptyIt()
        Assert.True(fn_Combo.Enabled)
        Assert.Equal({"Alpha", "Beta", "Beta", "Gamma", "New"}, fn_Combo.Entries)
        For Each sCommand In {"tool Output", "design " & sFile}
            ' The file is reopened before each command so that the drop-down is filled again
            ' before the tool or designer window empties it.
            oHost.Execute("open " & sFile)
            oHost.Execute(sCommand)
            Assert.False(fn_Combo.Enabled)
            Assert.Empty(fn_Combo.Entries)
        Next
    End Sub

    <Fact>
    Public Sub Pick_SelectsTheLaterDeclarationAtThePaneTop()
        ' Beta is declared twice, and the second one carries an attribute, but the stub records a
        ' declaration's line from its name, so the caret should land on the Sub line, not on
        ' <Obsolete>.
        oHost.Execute("pick Beta")
        Dim oDoc As Win = oHost.ActiveWindow
        Assert.Equal("Sub Beta(ByVal i As Integer)", oDoc.Lines(oDoc.CaretLine - 1).Trim)
        Assert.True(oDoc.Selected)
        Assert.Equal(oDoc.CaretLine, oDoc.TopLine)
    End Sub

    <Fact>
    Public Sub Edit_AddedSubIsListed_RemovedOneIsGone()
        File.WriteAllText(sFile, sSource.Replace("Module Tools", "Module Tools" & vbLf & "Sub Delta() : End Sub"))
        oHost.Execute("reload")
        Assert.Equal({"Alpha", "Beta", "Beta", "Delta", "Gamma", "New"}, fn_Combo.Entries)
        ' Cutting from "Module" onwards deletes Tools, and since reload skips deleted elements
        ' whose parent also went, only the module raises ElementDeleted, yet both Betas must
        ' leave.
        File.WriteAllText(sFile, sSource.Remove(sSource.IndexOf("Module")))
        oHost.Execute("reload")
        Assert.Equal({"Alpha", "Gamma", "New"}, fn_Combo.Entries)
    End Sub

    <Fact>
    Public Sub Unload_RemovesDropDownAndStopsListening_HostShutdownDropsIt()
        Dim oCombo As Ctl = fn_Combo()
        oHost.Execute("unload")
        Assert.Equal(4, oHost.Items.Count)
        oHost.Execute("tool Output")
        ' After unload, activating a tool window must no longer empty the detached combo, which
        ' shows that the handlers are gone.
        Assert.Equal(5, oCombo.Entries.Count)

        Dim oOther As New Host(AppDomain.CurrentDomain.BaseDirectory)
        oOther.Shutdown()
        ' A count back to four shows that the drop-down was added as Temporary and that Shutdown
        ' removed it.
        Assert.Equal(4, oOther.Items.Count)
    End Sub
End Class
