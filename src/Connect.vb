''' <summary>
''' Adds a combo box to the host's main menu bar that lists the functions of the active code
''' document and jumps to one when it is picked. Window activation and code-model add/delete events
''' call sb_Refresh. sb_Refresh remembers the document in oDocCurrent, walks its file code model
''' through sb_OutlineCode and the recursive sb_OutlineElement to fill the one-column oTbl, and
''' copies the sorted names into the combo. Choosing an entry raises Change, which runs the same
''' walk with bGoTo set so that it moves the caret instead of collecting names. oTbl exists only
''' during a single refresh, and the go-to walk reads oDocCurrent, so a refresh must come before any
''' selection.
''' </summary>
Public Class Connect
    Implements Extensibility.IDTExtensibility2

    Private oDTE2 As EnvDTE80.DTE2
    Private oAddIn As EnvDTE.AddIn

    ''' <summary>
    ''' Guards the combo creation in OnConnection so that only one combo is added per load.
    ''' OnDisconnection resets it on a user unload.
    ''' </summary>
    Public pb_ProcDDLStarted As Boolean = False
    ''' <summary>
    ''' WithEvents keeps the event objects referenced so their Handles methods keep firing. Setting
    ''' them to Nothing detaches those handlers.
    ''' </summary>
    Public WithEvents oWinEvents As EnvDTE.WindowEvents
    Public WithEvents oCodeModelEvents As EnvDTE80.CodeModelEvents
    Public WithEvents cbComboBox As Microsoft.VisualStudio.CommandBars.CommandBarComboBox

    Private oTbl As DataTable
    Private oDocCurrent As EnvDTE.Document

    Public Sub OnConnection(ByVal oApp As Object, ByVal oConnectMode As Extensibility.ext_ConnectMode, ByVal oThis_AddIn As Object, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnConnection
        oDTE2 = CType(oApp, EnvDTE80.DTE2)
        oAddIn = CType(oThis_AddIn, EnvDTE.AddIn)

        ' Events2 is needed because CodeModelEvents is not on the base Events interface.
        With DirectCast(oDTE2.Events, EnvDTE80.Events2)
            oWinEvents = .WindowEvents
            oCodeModelEvents = .CodeModelEvents
        End With

        If pb_ProcDDLStarted = False Then
            pb_ProcDDLStarted = True

            Dim oBtn As Microsoft.VisualStudio.CommandBars.CommandBarControl
            Dim oDDLCtrlCol As Microsoft.VisualStudio.CommandBars.CommandBarControls
            Dim oCmdBars As Microsoft.VisualStudio.CommandBars.CommandBars
            Dim iIndex As Integer
            Dim oMenubar As Microsoft.VisualStudio.CommandBars.CommandBar
            ' Creates a toolbar or sets the reference to an existing one
            oCmdBars = DirectCast(oDTE2.CommandBars, Microsoft.VisualStudio.CommandBars.CommandBars)
            ' The combo is added to the built-in "MenuBar" command bar.
            oMenubar = oCmdBars.Item("MenuBar")

            ' Get the Help menu control
            oBtn = oMenubar.Controls.Item("Help")
            ' Index of help menu control
            iIndex = oBtn.Index + 1
            ' New control to MenuBar and retrieve it
            oDDLCtrlCol = oMenubar.Controls()
            ' A temporary control is dropped when the host closes, so the next start adds no second
            ' one; OnDisconnection deletes it when the user unloads.
            cbComboBox = DirectCast(oDDLCtrlCol.Add(Type:=Microsoft.VisualStudio.CommandBars.MsoControlType.msoControlComboBox, Temporary:=True), Microsoft.VisualStudio.CommandBars.CommandBarComboBox)

            Try
                ' Set control style and add it to the toolbar
                With cbComboBox
                    ' Stays disabled until sb_PopulateCombobox fills it, so an empty list cannot
                    ' raise a jump.
                    .Enabled = False
                    .Width = 300
                    .DropDownLines = 70
                End With
            Catch ex As ArgumentException
                ' Control was already added to the toolbar
            End Try
        End If


    End Sub

    Public Sub OnCodeElement_Added(ByVal oNewElement As EnvDTE.CodeElement) Handles oCodeModelEvents.ElementAdded
        sb_Refresh(oNewElement.DTE.ActiveWindow)
    End Sub

    ''' <summary>
    ''' Refreshes the whole list rather than removing one entry, so overloads and renamed members
    ''' stay consistent with the code model.
    ''' </summary>
    Private Sub OnCodeElement_Deleted(ByVal oParent As Object, ByVal oDeletedElement As EnvDTE.CodeElement) Handles oCodeModelEvents.ElementDeleted
        ' oParent is a code element, or the project item for a top-level one. Refreshes whichever
        ' window is active, not necessarily the one holding the deleted element.
        sb_Refresh(oDTE2.ActiveWindow)
    End Sub

    Private Sub sb_BuildProcTable()
        Dim oCol As DataColumn
        ' Replaces any earlier table, so each refresh starts from an empty list. Each row holds
        ' one function name of at most 200 characters.
        oTbl = New DataTable("ProcList")
        oCol = New DataColumn
        With oCol
            .ColumnName = "Proc"
            .DataType = Type.GetType("System.String")
            .MaxLength = 200
        End With
        oTbl.Columns.Add(oCol)
    End Sub

    Public Sub OnDisconnection(ByVal oDisconnectMode As Extensibility.ext_DisconnectMode, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnDisconnection
        Try
            Select Case oDisconnectMode
                Case Extensibility.ext_DisconnectMode.ext_dm_UserClosed
                    oDTE2 = Nothing
                    oAddIn = Nothing
                    oTbl = Nothing
                    oDocCurrent = Nothing
                    oWinEvents = Nothing
                    oCodeModelEvents = Nothing
                    pb_ProcDDLStarted = False

                    ' Only a user unload removes the combo here; the host drops it when it closes.
                    cbComboBox.Delete()
            End Select
        Catch e As Exception
            System.Windows.Forms.MessageBox.Show(e.ToString)
        End Try
    End Sub

    Public Sub OnAddInsUpdate(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnAddInsUpdate
    End Sub

    Public Sub OnStartupComplete(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnStartupComplete
    End Sub

    Public Sub OnBeginShutdown(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnBeginShutdown
    End Sub

    ''' <summary>
    ''' With the defaults it collects function names into oTbl. With bGoTo True it selects the line
    ''' of every member named sProcName. Documents without a FileCodeModel, such as plain text
    ''' files, are skipped.
    ''' </summary>
    Private Sub sb_OutlineCode(ByVal oDoc As EnvDTE.Document, Optional ByVal sProcName As String = "", Optional ByVal bGoTo As Boolean = False)
        Dim oCodeElems As EnvDTE.CodeElements
        ' Try to obtain the FileCodeModel and then the CodeElements ("file-level")
        If IsNothing(oDoc.ProjectItem.FileCodeModel) = False Then
            With oDoc.ProjectItem.FileCodeModel
                oCodeElems = .CodeElements

                ' Iterate through each of the file-level elements
                Dim i As Integer
                ' Code-model collections are 1-based, so the loop runs from 1 to Count.
                For i = 1 To oDoc.ProjectItem.FileCodeModel.CodeElements.Count
                    Dim oCodeElem As EnvDTE80.CodeElement2 = oCodeElems.Item(i)
                    ' The Outline method is interested in the CodeElement's type
                    sb_OutlineElement(oCodeElem, sProcName, bGoTo)
                Next
            End With
        End If
    End Sub

    Private Sub sb_OutlineElement(ByVal oElem As EnvDTE80.CodeElement2, ByVal sProcName As String, ByVal bGoTo As Boolean)

        Dim oCodeClass As EnvDTE.CodeType
        Dim oCodeClassElems As EnvDTE.CodeElements
        Dim oCodeNamespace As EnvDTE.CodeNamespace
        Dim oCodeNamespaceElems As EnvDTE.CodeElements
        Dim oTextSelection As EnvDTE.TextSelection
        Dim oTextPane As EnvDTE.TextPane

        ' -- Is it a class, structure, module, or interface?
        If oElem.IsCodeType And (oElem.Kind <> EnvDTE.vsCMElement.vsCMElementDelegate) Then
            oCodeClass = CType(oElem, EnvDTE.CodeType)
            oCodeClassElems = oCodeClass.Members
            Dim i As Integer
            ' The table is created lazily, on the first code type found.
            If oTbl Is Nothing Then
                sb_BuildProcTable()
            End If

            For i = 1 To oCodeClassElems.Count
                ' Recurse - elements could be functions, attributes, properties, variables
                sb_OutlineElement(CType(oCodeClassElems.Item(i), EnvDTE80.CodeElement2), sProcName, bGoTo)

                If bGoTo = False Then
                    Select Case oCodeClassElems.Item(i).Kind
                        ' Only functions are listed. Properties, fields and events are walked but
                        ' not added.
                        Case EnvDTE.vsCMElement.vsCMElementFunction
                            Dim oRow As DataRow
                            oRow = oTbl.NewRow
                            oRow("Proc") = oCodeClassElems.Item(i).Name
                            oTbl.Rows.Add(oRow)
                        Case Else

                    End Select
                ElseIf bGoTo = True Then
                    ' Matching is by name alone. If overloads share a name, each match moves the
                    ' selection, so the last one reached in traversal order stays selected.
                    If oCodeClassElems.Item(i).Name = sProcName Then

                        oTextSelection = DirectCast(oDocCurrent.Selection, EnvDTE.TextSelection)
                        oTextPane = oTextSelection.TextPane
                        With oTextSelection
                            .MoveToPoint(oCodeClassElems.Item(i).StartPoint)
                            .SelectLine()
                        End With

                        ' Scrolls the pane so the member's first line sits at the top of the view.
                        oTextPane.TryToShow(oCodeClassElems.Item(i).StartPoint, EnvDTE.vsPaneShowHow.vsPaneShowTop)
                    End If
                Else
                End If
            Next
        ElseIf oElem.Kind = EnvDTE.vsCMElement.vsCMElementNamespace Then
            oCodeNamespace = CType(oElem, EnvDTE.CodeNamespace)
            oCodeNamespaceElems = oCodeNamespace.Members

            Dim i As Integer
            For i = 1 To oCodeNamespace.Members.Count
                sb_OutlineElement(CType(oCodeNamespaceElems.Item(i), EnvDTE80.CodeElement2), sProcName, bGoTo)
            Next
        End If
    End Sub

    Public Sub oWinEvents_WindowActivated(ByVal oWinGotFocus As EnvDTE.Window, ByVal oWinLostFocus As EnvDTE.Window) Handles oWinEvents.WindowActivated
        sb_Refresh(oWinGotFocus)
    End Sub

    Private Sub sb_Refresh(ByVal oWinGotFocus As EnvDTE.Window)
        cbComboBox.Enabled = False
        cbComboBox.Clear()

        ' Only document windows get a list. Designer views, whose captions contain "[Design]", and
        ' tool windows leave the combo cleared and disabled.
        If oWinGotFocus.Kind = "Document" And InStr(oWinGotFocus.Caption, "[Design]") = 0 Then

            oDocCurrent = oWinGotFocus.Document
            sb_OutlineCode(oDocCurrent)
            sb_PopulateCombobox()
        End If

        ' Drops the table once the combo holds the names. The next refresh builds a new table.
        oTbl = Nothing
    End Sub

    Private Sub sb_PopulateCombobox()
        Dim oDV As DataView = New DataView
        Dim ii As Integer
        Dim oDRV As DataRowView

        cbComboBox.Clear()

        With oDV
            .Table = oTbl
            ' Sorting through the DataView orders names alphabetically without changing the table.
            ' Duplicates remain. For example, Zeta, Alpha, Load and Load (an overload) appear as
            ' Alpha, Load, Load, Zeta.
            .Sort = "Proc"

            For ii = 0 To .Count - 1
                oDRV = oDV(ii)
                cbComboBox.AddItem(oDRV("Proc").ToString)
            Next
        End With

        cbComboBox.Enabled = True

    End Sub

    Private Sub cbComboBox_Change(ByVal Ctrl As Microsoft.VisualStudio.CommandBars.CommandBarComboBox) Handles cbComboBox.Change
        ' Passes the chosen text as sProcName. The walk then searches oDocCurrent, the document of
        ' the last refresh, not whichever window is active now.
        sb_OutlineCode(oDocCurrent, cbComboBox.Text, True)
    End Sub
End Class
