''' <summary>
''' Drives the Connect add-in through IDTExtensibility2 against in-memory Word, Excel, PowerPoint
''' and Access applications, checking its button, conversion and shutdown behaviour. Load makes the
''' start-up calls in order: OnConnection, then OnStartupComplete. Press loads the add-in, finds the
''' button by caption on the Standard bar and executes it. While the button runs, a WinForms timer
''' answers the modal dialog by setting DialogResult on every open form. Each test builds its own
''' application, so buttons and documents are never shared between tests.
''' </summary>
Public Class ConnectTests

    ''' <summary>Loads the add-in into the application as Office does at start-up.</summary>
    Private Shared Function Load(ByVal app As Object) As IDTExtensibility2
        Dim addIn As IDTExtensibility2 = New Connect
        ' custom is Nothing in every call these tests make.
        addIn.OnConnection(app, ext_ConnectMode.ext_cm_Startup, Nothing, Nothing)
        addIn.OnStartupComplete(Nothing)
        Return addIn
    End Function

    ''' <summary>Loads the add-in and presses its button, answering the dialog and any message box after it.</summary>
    Private Shared Sub Press(ByVal app As Object, ByVal answer As DialogResult)
        Load(app)
        ' A WinForms timer ticks through the message loop that the modal dialog pumps, so the
        ' handler runs while the dialog is open. Setting DialogResult there closes the dialog.
        Using answerer As New Timer With {.Interval = 100}
            AddHandler answerer.Tick, Sub()
                                          ' OpenForms is copied first because closing a form
                                          ' changes the collection during the loop.
                                          For Each openForm As Form In System.Windows.Forms.Application.OpenForms.Cast(Of Form).ToArray()
                                              openForm.DialogResult = answer
                                          Next
                                      End Sub
            answerer.Start()
            ' Execute returns only after the dialog closes; the Using block then stops and
            ' disposes the timer.
            app.CommandBars("Standard").Controls("Monconv").Execute()
        End Using
    End Sub

    <Theory>
    <InlineData("Ìîíãîë ÀÿÐ", "Монгол АяР")>
    <InlineData("ª¿¥ ¹5 «»", "Өү₮ №5 «»")>
    <InlineData("abc Монгол", "abc Монгол")>
    Public Sub Convert2UTF_MapsLegacyFontCodes(ByVal legacy As String, ByVal expected As String)
        ' The Word application only serves as host. The third case shows that text with no legacy
        ' codes passes through unchanged.
        Assert.Equal(expected, New MsOfficeHost(New Word.Application).convert2UTF(legacy))
    End Sub

    <Fact>
    Public Sub Load_PutsOneMonconvButtonOnEachHostsStandardBar()
        For Each app As Object In {New Word.Application, New Excel.Application, New PowerPoint.Application, New Access.Application}
            Load(app)
            ' Loading twice must still leave a single button, as Assert.Single checks.
            Load(app)
            Dim controls As CommandBarControls = app.CommandBars("Standard").Controls
            Assert.Single(controls)
            Assert.Equal("Monconv", controls(0).Caption)
            Assert.Equal("Convert to UTF-8 using Monconv", controls(0).TooltipText)
            Assert.Equal("!<Monconv4Office.Connect>", controls(0).OnAction)
            Assert.True(controls(0).Visible)
        Next
    End Sub

    <Fact>
    Public Sub Click_OK_ConvertsWordParagraphs()
        Dim wd As New Word.Application
        ' A whitespace-only paragraph must survive unchanged. Each expected text keeps its
        ' trailing paragraph mark.
        For Each text As String In {"Ìîíãîë «Óëñ»", "  ", "ª¿ ¹5"}
            wd.ActiveDocument.Paragraphs.Add(New Word.Paragraph(text))
        Next
        Press(wd, DialogResult.OK)
        Assert.Equal({"Монгол «Улс»" & vbCr, "  " & vbCr, "Өү №5" & vbCr}, wd.ActiveDocument.Paragraphs.Select(Function(p) p.Range.Text))
    End Sub

    <Fact>
    Public Sub Click_Cancel_ChangesNothing()
        Dim wd As New Word.Application
        wd.ActiveDocument.Paragraphs.Add(New Word.Paragraph("Ìîíãîë"))
        Press(wd, DialogResult.Cancel)
        Assert.Equal("Ìîíãîë" & vbCr, wd.ActiveDocument.Paragraphs(1).Range.Text)
    End Sub

    <Fact>
    Public Sub Click_OK_ConvertsExcelSelectedTextCellsOnly()
        Dim xl As New Excel.Application
        ' Only the plain text cell may change. The formula text, the number and Nothing must come
        ' back as they were.
        Dim cells = {"Ìîíãîë", "=""Ì""", 12.5, Nothing}.Select(Function(v) New Excel.Range With {.Value2 = v}).ToArray()
        xl.Selection = New Excel.Range(cells)
        Press(xl, DialogResult.OK)
        Assert.Equal({"Монгол", "=""Ì""", 12.5, Nothing}, cells.Select(Function(c) c.Value2))
    End Sub

    <Fact>
    Public Sub Click_OK_ConvertsEveryPowerPointShape()
        Dim pt As New PowerPoint.Application
        ' Nothing stands for a picture, which has no text frame.
        For Each texts As String() In {({Nothing, "Ìîíãîë", "«Óëñ»"}), ({"ª¿"})}
            Dim sl As New PowerPoint.Slide
            For Each text As String In texts
                Dim sh As New PowerPoint.Shape
                ' A shape whose TextFrame is Nothing stands for a picture. Its expected value is
                ' Nothing through the ?. operator.
                If text Is Nothing Then sh.TextFrame = Nothing Else sh.TextFrame.TextRange.Text = text
                sl.Shapes.Add(sh)
            Next
            pt.ActivePresentation.Slides.Add(sl)
        Next
        Press(pt, DialogResult.OK)
        Assert.Equal({Nothing, "Монгол", "«Улс»", "Өү"}, pt.ActivePresentation.Slides.SelectMany(Function(s) s.Shapes).Select(Function(sh) sh.TextFrame?.TextRange.Text))
    End Sub

    <Fact>
    Public Sub OnBeginShutdown_RemovesOnlyTheMonconvButton()
        Dim wd As New Word.Application
        ' The Standard bar itself stays, so the lookup succeeds and its control list must be
        ' empty.
        Load(wd).OnBeginShutdown(Nothing)
        Assert.Empty(wd.CommandBars("Standard").Controls)
    End Sub

End Class
