' Adds a button to the Office host's Standard command bar that, after a confirmation dialog,
' rewrites the active document's text by mapping single-byte codes 0x80–0xFF to Unicode code
' points. Connect is the COM add-in entry point. OnConnection wraps the host object in
' MsOfficeHost, OnStartupComplete finds or creates the button, and the button's Click handler
' calls MsOfficeHost.convertActiveDoc. MsOfficeHost holds at most one non-null reference, for the
' detected host, and passes each piece of text through convert2UTF. OnConnection must run first,
' because the bars property reads the reference that the MsOfficeHost constructor sets.
Imports Microsoft.Office.Core
Imports Extensibility
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Word = Microsoft.Office.Interop.Word
Imports Excel = Microsoft.Office.Interop.Excel
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint
Imports Access = Microsoft.Office.Interop.Access


''' <summary>
''' The ProgId given here must match the text assigned to OnAction in OnStartupComplete, or the host
''' cannot route the button to this add-in.
''' </summary>
<GuidAttribute("133F472C-95F6-4F91-838C-D8EDA7DCB0DE"), ProgIdAttribute("Monconv4Office.Connect")> Public Class Connect
    Implements Extensibility.IDTExtensibility2

    ''' <summary>
    ''' WithEvents lets btnConv_Click receive this button's Click events, and the same reference is
    ''' later used to delete the button.
    ''' </summary>
    Private WithEvents stdButton As CommandBarButton

    Private addInInstance As Object
    Private officeHost As MsOfficeHost
    Dim bar As CommandBar

    Public Sub OnBeginShutdown(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnBeginShutdown
        ' The button is removed here during host shutdown, which is why OnDisconnection skips
        ' deleting it in that mode.
        stdButton.Delete()
        addInInstance = Nothing
    End Sub

    ' Extensibility.IDTExtensibility2 Members
    Sub OnAddInsUpdate(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnAddInsUpdate
    End Sub

    ' Extensibility.IDTExtensibility2 Members
    Sub OnStartupComplete(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnStartupComplete
        bar = officeHost.bars.Item("Standard")
        Try
            ' Controls.Item throws when no control has this caption, so the Catch block creates
            ' the button only when it does not already exist.
            stdButton = CType(bar.Controls.Item("Monconv"), CommandBarButton)
        Catch ex As Exception

            stdButton = officeHost.addBarButton(bar, "Monconv", 111, "Convert to UTF-8 using Monconv")
        End Try

        ' The "!<ProgId>" form ties the button's action to this add-in by its ProgId.
        stdButton.OnAction = "!<Monconv4Office.Connect>"
        stdButton.Visible = True
    End Sub

    ' Extensibility.IDTExtensibility2 Members
    Sub OnDisconnection(ByVal RemoveMode As Extensibility.ext_DisconnectMode, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnDisconnection
        If RemoveMode <> Extensibility.ext_DisconnectMode.ext_dm_HostShutdown Then
            stdButton.Delete()
        End If
        officeHost.dispose()
    End Sub

    ' Extensibility.IDTExtensibility2 Members
    Sub OnConnection(ByVal application As Object, _
                    ByVal connectMode As Extensibility.ext_ConnectMode, _
                    ByVal addInInst As Object, _
                    ByRef custom As System.Array) _
                Implements Extensibility.IDTExtensibility2.OnConnection

        officeHost = New MsOfficeHost(application)
        addInInstance = addInInst
        ' When the add-in is loaded after startup, the host does not raise OnStartupComplete, so
        ' it is called here to build the button.
        If connectMode <> Extensibility.ext_ConnectMode.ext_cm_Startup Then
            Me.OnStartupComplete(custom)
        End If

    End Sub


    Private Sub btnConv_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles stdButton.Click

        Dim dlgMonconv As New frmMonconv

        Try
            dlgMonconv.StartPosition = FormStartPosition.CenterParent
            Dim clResponse As DialogResult
            clResponse = dlgMonconv.ShowDialog

            ' Only OK starts a conversion; Cancel and any other result leave the document
            ' unchanged.
            If clResponse = DialogResult.OK Then
                officeHost.convertActiveDoc()
            ElseIf clResponse = DialogResult.Cancel Then

            End If

        Catch
            ' Errors raised inside convertActiveDoc are caught and shown there, so this message
            ' covers failures in the dialog or the call itself.
            MsgBox("Problem with application connection")
        End Try

    End Sub

End Class

Public Class MsOfficeHost
    Private wd As Word.Application
    Private xl As Excel.Application
    Private pt As PowerPoint.Application
    Private ac As Access.Application

    Dim exceptSrc As Integer() = {&HBB, &HB9, &HB7, &HB6, &HB5, &HB1, &HB0, &HAE, &HAD, &HAC, &HAB, &HA9, &HA7, &HA6, &HA5, &HA4, &H9B, &H99, &H98, &H97, &H96, &H95, &H94, &H93, &H92, &H91, &H8B, &H89, &H88, &H87, &H86, &H85, &H84, &H82, &HB8, &HA8, &HBF, &HAF, &HBA, &HAA, &HA0}
    Dim exceptTrg As Integer() = {&HBB, &H2116, &HB7, &HB6, &HB5, &HB1, &HB0, &HAE, &HAD, &HAC, &HAB, &HA9, &HA7, &HA6, &H20AE, &HA4, &H203A, &H2122, &H20, &H2014, &H2013, &H2022, &H201D, &H201C, &H2019, &H2018, &H2039, &H2030, &H20AC, &H2021, &H2020, &H2026, &H205A, &H201A, &H451, &H401, &H4AF, &H4AE, &H4E9, &H4E8, &HA0}


    Sub dispose()
        xl = Nothing
        wd = Nothing
        pt = Nothing
        ac = Nothing
    End Sub

    Public Sub New(ByVal application As Object)
        ' The Name property is read by late binding because application is typed Object. An
        ' unmatched name leaves all four fields Nothing, so bars returns Nothing and
        ' convertActiveDoc does nothing.
        Dim appName As String = application.GetType().InvokeMember("Name", System.Reflection.BindingFlags.GetProperty, _
                        Nothing, application, Nothing).ToString()

        Select Case appName
            Case "Microsoft Word"
                wd = CType(application, Word.Application)
            Case "Microsoft Excel"
                xl = CType(application, Excel.Application)
            Case "Microsoft PowerPoint"
                pt = CType(application, PowerPoint.Application)
            Case "Microsoft Access"
                ac = CType(application, Access.Application)
        End Select

    End Sub

    Public ReadOnly Property bars() As CommandBars
        Get
            If Not wd Is Nothing Then
                Return wd.CommandBars
            ElseIf Not xl Is Nothing Then
                Return xl.CommandBars
            ElseIf Not pt Is Nothing Then
                Return pt.CommandBars
            ElseIf Not ac Is Nothing Then
                Return ac.CommandBars
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public Function addBarButton(ByVal bar As CommandBar, ByVal name As String, ByVal faceId As Integer, ByVal tooltip As String) As CommandBarButton
        Dim button As CommandBarButton
        ' The last argument, True, makes the control temporary, so the host does not keep it after
        ' the session ends.
        button = CType(bar.Controls.Add(MsoControlType.msoControlButton, , , , True), CommandBarButton)
        With button
            .Caption = name
            .TooltipText = tooltip
            .Tag = tooltip
            .Style = MsoButtonStyle.msoButtonCaption
        End With
        Return button
    End Function


    Public Sub convertActiveDoc()

        Try
            If Not wd Is Nothing Then

                Dim wdDoc As Word.Document = wd.ActiveDocument
                wdDoc.Content.Find.ClearFormatting()
                Dim i As Integer

                ' The loop bound is read once, when the loop starts. Paragraphs that are empty or
                ' contain only whitespace are skipped.
                For i = 1 To wdDoc.Paragraphs.Count
                    Dim p As Word.Paragraph = wdDoc.Paragraphs(i)
                    If p.Range.Text.Trim <> String.Empty Then p.Range.Text = convert2UTF(p.Range.Text)
                Next

                MsgBox("Your word document has been converted!" & vbCrLf, MsgBoxStyle.Information, "Monconv 1.1 for MS office!")


            ElseIf Not xl Is Nothing Then
                Dim rn As Excel.Range
                ' Only the selected cells are converted. Formulas and numeric values are left
                ' untouched, so calculations keep working.
                For Each rn In xl.Selection
                    If Not IsNothing(rn.Value2) Then
                        If rn.HasFormula = False And Not IsNumeric(rn.Value2) Then
                            rn.Value2 = convert2UTF(rn.Value2)
                        End If

                    End If
                Next

                MsgBox("Your Excel document has been converted!" & vbCrLf, MsgBoxStyle.Information, "Monconv 1.1 for MS office!")

            ElseIf Not pt Is Nothing Then
                Dim pr As PowerPoint.Presentation = pt.ActivePresentation
                Dim sl As PowerPoint.Slide
                Dim sh As PowerPoint.Shape


                ' Every shape with a text frame on every slide is rewritten. The Access host has
                ' no branch here, so nothing is converted and no message appears.
                For Each sl In pr.Slides
                    For Each sh In sl.Shapes
                        If sh.HasTextFrame = MsoTriState.msoTrue Then
                            sh.TextFrame.TextRange.Text = convert2UTF(sh.TextFrame.TextRange.Text)
                        End If
                    Next
                Next
                MsgBox("Your PowerPoint document has been converted!" & vbCrLf, MsgBoxStyle.Information, "Monconv 1.1 for MS office!")

            End If


        Catch ex As Exception
            ' Any failure in the host object model is shown in full, and work done before the
            ' failure remains in the document.
            MsgBox(ex.ToString)

        End Try


    End Sub

    Function convert2UTF(ByVal strData As String) As String
        Dim nCode As Integer
        Dim strResult As String
        Dim nIndex As Integer
        Dim i As Integer


        ' Asc returns the character's code in the system ANSI code page, so only codes from 0x80
        ' to 0xFF are remapped. All other characters are copied through unchanged.
        For i = 0 To strData.Length - 1
            nCode = Asc(strData.Chars(i))
            If &H100 > nCode And nCode > &H7F Then
                nIndex = Array.IndexOf(exceptSrc, nCode)
                If nIndex < 0 Then
                    ' A code not in the table is shifted by 0x350 as in Windows-1251, e.g. 0xC0
                    ' becomes 0x410 (А) and 0xE0 becomes 0x430 (а); a table target stays as it is.
                    nCode = nCode + &H350
                Else
                    ' exceptSrc and exceptTrg are parallel arrays and must keep the same length
                    ' and order. For example, 0xB9 is found at index 1 and becomes exceptTrg(1) =
                    ' 0x2116.
                    nCode = exceptTrg(nIndex)
                End If

                ' This remap runs on both shifted and table results. For example, 0xB4 is not in
                ' the table, so it shifts to 0xB4 + 0x350 = 0x404, and that value then becomes
                ' 0x4E8.
                Select Case nCode
                    Case &H457 '&Yi
                        nCode = &H4AF

                    Case &H407
                        nCode = &H4AE

                    Case &H454 '&Ye
                        nCode = &H4E9
                    Case &H404
                        nCode = &H4E8

                End Select
                ' ChrW is used so that the resulting code is taken directly as a UTF-16 code unit
                ' and is not converted through a code page.
                strResult &= ChrW(nCode)
            Else
                strResult &= strData.Chars(i)
            End If

        Next
        ' For empty input the loop body never runs, so the unassigned result, Nothing, is
        ' returned.
        Return strResult
    End Function

    ''' <summary>
    ''' Pairs a source code with a target code, which is the same relationship that matching indexes
    ''' of exceptSrc and exceptTrg express.
    ''' </summary>
    Public Structure CHARMAP
        Public src As Integer
        Public trg As Integer
        Public Sub New(ByVal src As Integer, ByVal trg As Integer)
            Me.src = src
            Me.trg = trg
        End Sub
    End Structure
End Class
