' Stand-in for Visual Studio, which cannot run here: it loads the add-in named by the .AddIn file
' beside it and plays the host's part from the user's commands on standard input (README.md).

''' <summary>
''' The host as DTE2, Events2, WindowEvents, CodeModelEvents, CommandBars and menu bar.
''' </summary>
Public Class Host
    Inherits StandIn

    Public ReadOnly Events As Host = Me
    Public ReadOnly CommandBars As Host = Me
    Public ReadOnly Controls As Host = Me
    Public ReadOnly Items As New List(Of Ctl)
    Public ActiveWindow As Win
    Private oConnect As IDTExtensibility2

    Public Sub New(ByVal sFolder As String)
        For Each sCaption In {"File", "Edit", "View", "Help"}
            Items.Add(New Ctl With {.Caption = sCaption, .Bar = Me, .Type = MsoControlType.msoControlPopup})
        Next
        Dim oXml As XElement = XElement.Load(Directory.GetFiles(sFolder, "*.AddIn")(0))
        Dim fValue = Function(sName As String) oXml.Descendants.First(Function(o) o.Name.LocalName = sName).Value
        oConnect = Assembly.LoadFrom(Path.Combine(sFolder, fValue("Assembly"))).CreateInstance(fValue("FullClassName"))
        oConnect.OnConnection(Proxy.Wrap(Me), ext_ConnectMode.ext_cm_Startup, Proxy.Wrap(New StandIn), Nothing)
        oConnect.OnStartupComplete(Nothing)
    End Sub

    Public Shared Sub Main()
        Dim oHost As New Host(AppDomain.CurrentDomain.BaseDirectory)
        Console.WriteLine(oHost.Show)
        Dim sLine As String = Console.ReadLine
        Do Until sLine Is Nothing
            Try
                oHost.Execute(sLine)
            Catch ex As Exception
                Console.Error.WriteLine(ex.Message)
            End Try
            Console.WriteLine(oHost.Show)
            sLine = Console.ReadLine
        Loop
        oHost.Shutdown()
        Console.WriteLine(oHost.Show)
    End Sub

    Public Sub Execute(ByVal sLine As String)
        Dim sArg As String = sLine.Substring(sLine.IndexOf(" "c) + 1).Trim
        Select Case sLine.Split(" "c)(0)
            Case "open"
                sb_Activate(New Win(Me, Path.GetFileName(sArg), sArg))
            Case "design"
                sb_Activate(New Win(Me, Path.GetFileName(sArg) & " [Design]", sArg))
            Case "tool"
                sb_Activate(New Win(Me, sArg, Nothing))
            Case "pick"
                Dim oCombo As Ctl = Items.Find(Function(o) o.Type = MsoControlType.msoControlComboBox)
                If Not oCombo?.Enabled OrElse Not oCombo.Entries.Contains(sArg) Then Throw New ArgumentException(sArg & " is not in the drop-down")
                oCombo.Text = sArg
                oCombo.Raise("Change", oCombo)
            Case "reload"
                sb_Reload()
            Case "unload"
                oConnect.OnDisconnection(ext_DisconnectMode.ext_dm_UserClosed, Nothing)
                oConnect = Nothing
            Case Else
                Throw New ArgumentException("unknown command: " & sLine)
        End Select
    End Sub

    Public Sub Shutdown()
        If oConnect Is Nothing Then Return
        oConnect.OnBeginShutdown(Nothing)
        oConnect.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, Nothing)
        Items.RemoveAll(Function(o) o.Temporary)
    End Sub

    Public Function Show() As String
        Dim sShow As String = "MenuBar: " & String.Join(" | ", Items.Select(Function(o) If(o.Caption,
            $"[drop-down {If(o.Enabled, "enabled", "disabled")}, {o.Width} wide, {o.DropDownLines} lines: {String.Join(", ", o.Entries)}]")))
        Dim oDoc As Win = ActiveWindow?.Document
        If oDoc Is Nothing Then Return sShow
        Return sShow & $"{vbLf}{oDoc.Caption}: caret on line {oDoc.CaretLine}{If(oDoc.Selected, " (selected)", "")}: {oDoc.Lines(oDoc.CaretLine - 1).Trim}{vbLf}top line {oDoc.TopLine}"
    End Function

    ''' <summary>
    ''' The filter is ignored and the host itself comes back, so activations of every window reach
    ''' the add-in, whereas in Visual Studio a window passed as the filter limits these events to
    ''' that window.
    ''' </summary>
    Public Function WindowEvents(ByVal oFilter As Object) As Host
        Return Me
    End Function

    ''' <summary>
    ''' The filter is ignored here as well, whereas in Visual Studio a code element passed as the
    ''' filter narrows which code model events are raised.
    ''' </summary>
    Public Function CodeModelEvents(ByVal oFilter As Object) As Host
        Return Me
    End Function

    Public Function Item(ByVal sName As String) As Object
        Return If(sName = "MenuBar", Me, Items.Find(Function(o) o.Caption = sName))
    End Function

    ''' <summary>
    ''' Type, Id, Parameter, Before (a 1-based place, else the end), Temporary.
    ''' </summary>
    Public Function Add(ByVal ParamArray oArgs() As Object) As Ctl
        ' Id and Parameter (oArgs(1) and oArgs(2)) are ignored, so unlike the Office command bar,
        ' this stub cannot add a built-in control by its Id.
        Dim oCtl As New Ctl With {.Bar = Me, .Type = oArgs(0), .Temporary = oArgs(4)}
        Items.Insert(If(TypeOf oArgs(3) Is Missing, Items.Count, oArgs(3) - 1), oCtl)
        Return oCtl
    End Function

    Private Sub sb_Activate(ByVal oWin As Win)
        Dim oLost As Win = ActiveWindow
        ActiveWindow = oWin
        Raise("WindowActivated", oWin, oLost)
    End Sub

    ''' <summary>
    ''' Re-reads the active file and raises ElementAdded and ElementDeleted for what has changed.
    ''' </summary>
    Private Sub sb_Reload()
        Dim oDoc As Win = ActiveWindow?.Document
        If oDoc Is Nothing Then Throw New InvalidOperationException("reload needs an active document")
        Dim oGone As List(Of Elem) = oDoc.FileCodeModel.All
        oDoc.Read()
        For Each oElem In oDoc.FileCodeModel.All
            Dim oSame As Elem = oGone.Find(Function(o) o.Key = oElem.Key)
            If oSame Is Nothing Then Raise("ElementAdded", oElem) Else oGone.Remove(oSame)
        Next
        For Each oElem In oGone.Where(Function(o) Not oGone.Contains(o.Parent))
            Raise("ElementDeleted", If(oElem.Parent.Key Is Nothing, CObj(oDoc), oElem.Parent), oElem)
        Next
    End Sub
End Class

''' <summary>
''' Casts to any interface and hands each call to the stand-in's member of the same name.
''' </summary>
Public Class Proxy
    Inherits RealProxy
    Implements IRemotingTypeInfo

    Private ReadOnly oTarget As StandIn

    Private Sub New(ByVal oStandIn As StandIn)
        MyBase.New(GetType(MarshalByRefObject))
        oTarget = oStandIn
    End Sub

    Public Shared Function Wrap(ByVal o As Object) As Object
        Return If(TypeOf o Is StandIn, New Proxy(o).GetTransparentProxy, o)
    End Function

    Public Shared Function Unwrap(ByVal o As Object) As Object
        Return If(RemotingServices.IsTransparentProxy(o), DirectCast(RemotingServices.GetRealProxy(o), Proxy).oTarget, o)
    End Function

    Public Overrides Function Invoke(ByVal oMsg As IMessage) As IMessage
        Dim oCall As IMethodCallMessage = oMsg
        Dim oArgs() As Object = oCall.Args.Select(AddressOf Unwrap).ToArray
        Dim sMember As String = oCall.MethodName.Substring(oCall.MethodName.IndexOf("_"c) + 1)
        Dim oResult As Object = Nothing
        Select Case oCall.MethodName.Substring(0, oCall.MethodName.Length - sMember.Length)
            Case "add_"
                oTarget.Handlers.Add(New KeyValuePair(Of String, [Delegate])(sMember, oArgs(0)))
            Case "remove_"
                oTarget.Handlers.Remove(New KeyValuePair(Of String, [Delegate])(sMember, oArgs(0)))
            Case "get_"
                oResult = CallByName(oTarget, sMember, CallType.Get, oArgs)
            Case "set_"
                CallByName(oTarget, sMember, CallType.Let, oArgs)
            Case Else
                oResult = CallByName(oTarget, sMember, CallType.Method, oArgs)
        End Select
        Return New ReturnMessage(Wrap(oResult), Nothing, 0, oCall.LogicalCallContext, oCall)
    End Function

    Public Function CanCastTo(ByVal oType As Type, ByVal o As Object) As Boolean Implements IRemotingTypeInfo.CanCastTo
        Return True
    End Function

    Public Property TypeName As String Implements IRemotingTypeInfo.TypeName
End Class

''' <summary>
''' Base of the stand-ins: keeps the add-in's event handlers and raises them.
''' </summary>
Public Class StandIn
    Public ReadOnly Handlers As New List(Of KeyValuePair(Of String, [Delegate]))

    Public Sub Raise(ByVal sEvent As String, ByVal ParamArray oArgs() As Object)
        For Each oPair In Handlers.Where(Function(o) o.Key = sEvent).ToArray
            Try
                oPair.Value.DynamicInvoke(oArgs.Select(AddressOf Proxy.Wrap).ToArray)
            Catch ex As TargetInvocationException
                Console.Error.WriteLine(ex.InnerException.ToString)
            End Try
        Next
    End Sub
End Class

''' <summary>
''' A menu, or a combo box with its entries.
''' </summary>
Public Class Ctl
    Inherits StandIn

    Public Bar As Host
    Public Type As MsoControlType
    Public Caption, Text As String
    Public Enabled As Boolean = True
    Public Temporary As Boolean
    Public Width, DropDownLines As Integer
    Public ReadOnly Entries As New List(Of String)

    Public Function Index() As Integer
        Return Bar.Items.IndexOf(Me) + 1
    End Function

    Public Sub Clear()
        Entries.Clear()
    End Sub

    ''' <summary>
    ''' The index argument is ignored and the text always goes to the end, unlike the Office combo
    ''' box, which inserts at the given 1-based index.
    ''' </summary>
    Public Sub AddItem(ByVal sText As String, ByVal ParamArray oIndex() As Object)
        Entries.Add(sText)
    End Sub

    Public Sub Delete(ByVal ParamArray oTemporary() As Object)
        Bar.Items.Remove(Me)
    End Sub
End Class

''' <summary>
''' A window; one with a file is also its Document, ProjectItem, TextSelection and TextPane.
''' </summary>
Public Class Win
    Inherits StandIn

    Public ReadOnly Caption, Kind As String
    Public ReadOnly Document As Win
    Public ReadOnly ProjectItem As Win = Me
    Public ReadOnly Selection As Win = Me
    Public ReadOnly TextPane As Win = Me
    Public FileCodeModel As Elem
    Public Lines() As String
    Public CaretLine As Integer = 1
    Public TopLine As Integer = 1
    Public Selected As Boolean
    Private ReadOnly oHost As Host
    Private ReadOnly sFile As String

    Public Sub New(ByVal oDTE As Host, ByVal sCaption As String, ByVal sPath As String)
        oHost = oDTE
        Caption = sCaption
        Kind = If(sPath Is Nothing, "Tool", "Document")
        sFile = sPath
        If sPath Is Nothing Then Return
        Document = Me
        Read()
    End Sub

    Public Sub Read()
        Dim oTree As SyntaxTree = VisualBasicSyntaxTree.ParseText(File.ReadAllText(sFile))
        Lines = oTree.GetText.Lines.Select(Function(o) o.ToString).ToArray
        CaretLine = Math.Min(CaretLine, Lines.Length)
        FileCodeModel = New Elem(oHost)
        FileCodeModel.ReadMembers(oTree.GetRoot.ChildNodes)
    End Sub

    ''' <summary>
    ''' bExtend is ignored, so the caret always moves and any selection is dropped, whereas Visual
    ''' Studio extends the selection to the point when bExtend is True.
    ''' </summary>
    Public Sub MoveToPoint(ByVal oPoint As Elem, ByVal bExtend As Boolean)
        CaretLine = oPoint.Line
        Selected = False
    End Sub

    Public Sub SelectLine()
        Selected = True
    End Sub

    ''' <summary>
    ''' Only vsPaneShowTop moves TopLine, and the result is always True, whereas Visual Studio also
    ''' scrolls for the other modes and returns False when it cannot show the text.
    ''' </summary>
    Public Function TryToShow(ByVal oPoint As Elem, ByVal iHow As vsPaneShowHow, ByVal ParamArray oPointOrCount() As Object) As Boolean
        If iHow = vsPaneShowHow.vsPaneShowTop Then TopLine = oPoint.Line
        Return True
    End Function
End Class

''' <summary>
''' A code element, also its Members and StartPoint; a file's root is its FileCodeModel.
''' </summary>
Public Class Elem
    Inherits StandIn

    Private Shared ReadOnly oKinds As New Dictionary(Of SyntaxKind, vsCMElement) From {
        {SyntaxKind.NamespaceStatement, vsCMElementNamespace}, {SyntaxKind.ClassStatement, vsCMElementClass},
        {SyntaxKind.ModuleStatement, vsCMElementModule}, {SyntaxKind.StructureStatement, vsCMElementStruct},
        {SyntaxKind.InterfaceStatement, vsCMElementInterface}, {SyntaxKind.EnumStatement, vsCMElementEnum},
        {SyntaxKind.DelegateSubStatement, vsCMElementDelegate}, {SyntaxKind.DelegateFunctionStatement, vsCMElementDelegate},
        {SyntaxKind.SubStatement, vsCMElementFunction}, {SyntaxKind.FunctionStatement, vsCMElementFunction},
        {SyntaxKind.SubNewStatement, vsCMElementFunction}, {SyntaxKind.OperatorStatement, vsCMElementFunction},
        {SyntaxKind.PropertyStatement, vsCMElementProperty}, {SyntaxKind.EventStatement, vsCMElementEvent}}
    Public ReadOnly DTE As Host
    Public ReadOnly Parent As Elem
    Public ReadOnly Name, Key As String
    Public ReadOnly Kind As vsCMElement
    Public ReadOnly IsCodeType As Boolean
    Public ReadOnly Line As Integer
    Public ReadOnly Members As Elem = Me
    Public ReadOnly CodeElements As Elem = Me
    Public ReadOnly StartPoint As Elem = Me
    Private ReadOnly oChildren As New List(Of Elem)

    Public Sub New(ByVal oDTE As Host, Optional ByVal oParent As Elem = Nothing, Optional ByVal oName As Object = Nothing, Optional ByVal iKind As vsCMElement = 0)
        DTE = oDTE
        Parent = oParent
        Kind = iKind
        IsCodeType = {vsCMElementClass, vsCMElementModule, vsCMElementStruct, vsCMElementInterface, vsCMElementEnum, vsCMElementDelegate}.Contains(iKind)
        If oParent Is Nothing Then Return
        Name = oName.ToString
        Line = oName.GetLocation.GetLineSpan.StartLinePosition.Line + 1
        Key = oParent.Key & "/" & iKind & " " & Name
        oParent.oChildren.Add(Me)
    End Sub

    Public Function Count() As Integer
        Return oChildren.Count
    End Function

    ''' <summary>
    ''' Only a 1-based number is accepted here, whereas Visual Studio's CodeElements.Item also takes
    ''' an element's name.
    ''' </summary>
    Public Function Item(ByVal iIndex As Integer) As Elem
        Return oChildren(iIndex - 1)
    End Function

    Public Function All() As List(Of Elem)
        Dim oAll As New List(Of Elem)(oChildren)
        oChildren.ForEach(Sub(o) oAll.AddRange(o.All))
        Return oAll
    End Function

    ''' <summary>
    ''' Adds the declarations among oNodes, and those of namespaces and types in turn.
    ''' </summary>
    Public Sub ReadMembers(ByVal oNodes As IEnumerable(Of SyntaxNode))
        For Each oNode In oNodes
            If TypeOf oNode Is FieldDeclarationSyntax Then
                For Each oVar In DirectCast(oNode, FieldDeclarationSyntax).Declarators.SelectMany(Function(o) o.Names)
                    Dim oField As New Elem(DTE, Me, oVar.Identifier, vsCMElementVariable)
                Next
                Continue For
            End If
            Dim oStmt As SyntaxNode = If(oKinds.ContainsKey(oNode.Kind), oNode, oNode.ChildNodes.FirstOrDefault)
            If oStmt Is Nothing OrElse Not oKinds.ContainsKey(oStmt.Kind) Then Continue For
            Dim oName As Object
            Select Case oStmt.Kind
                Case SyntaxKind.NamespaceStatement
                    oName = DirectCast(oStmt, NamespaceStatementSyntax).Name
                Case SyntaxKind.SubNewStatement
                    oName = DirectCast(oStmt, SubNewStatementSyntax).NewKeyword
                Case SyntaxKind.OperatorStatement
                    oName = DirectCast(oStmt, OperatorStatementSyntax).OperatorToken
                Case Else
                    oName = CObj(oStmt).Identifier
            End Select
            Dim oElem As New Elem(DTE, Me, oName, oKinds(oStmt.Kind))
            If oStmt IsNot oNode And (oElem.IsCodeType Or oElem.Kind = vsCMElementNamespace) Then oElem.ReadMembers(oNode.ChildNodes.Skip(1))
        Next
    End Sub
End Class
