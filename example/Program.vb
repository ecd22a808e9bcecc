' Plays Office's part for the add-in: opens a text file as the active document of the stand-in
' Word, Excel, PowerPoint or Access, loads Monconv4Office.Connect as Office does at start-up,
' presses its Monconv button and prints the document as it then stands.
Module Program

    Function Main(ByVal args As String()) As Integer
        ' UTF8Encoding(False) gives no preamble, so the printed document does not begin with a
        ' byte-order mark.
        Console.OutputEncoding = New Text.UTF8Encoding(False)
        ' Anything other than exactly two arguments, or a missing file, prints the usage line and
        ' exits with 1.
        If args.Length <> 2 OrElse Not IO.File.Exists(args(1)) Then Return Usage()
        Dim lines As String() = IO.File.ReadAllLines(args(1), Text.Encoding.UTF8)
        Dim app As Object
        Dim document As Func(Of IEnumerable(Of String))

        Select Case args(0)
            Case "word"
                Dim wd As New Word.Application
                For Each line As String In lines
                    wd.ActiveDocument.Paragraphs.Add(New Word.Paragraph(line))
                Next
                ' Each paragraph's text ends in the paragraph mark vbCr, so it is trimmed for
                ' printing.
                document = Function() wd.ActiveDocument.Paragraphs.Select(Function(p) p.Range.Text.TrimEnd(vbCr))
                app = wd
            Case "excel"
                Dim xl As New Excel.Application
                ' Each line becomes one row of cells split at tabs; "a<tab>b" and "c" give rows of
                ' two and one cells.
                Dim rows As Excel.Range()() = lines.Select(Function(line) line.Split(vbTab).Select(Function(v) New Excel.Range With {.Value2 = v}).ToArray()).ToArray()
                ' The selection flattens all rows into one range of three cells in that example,
                ' while rows keeps the layout for printing.
                xl.Selection = New Excel.Range(rows.SelectMany(Function(row) row).ToArray())
                document = Function() rows.Select(Function(row) String.Join(vbTab, row.Select(Function(cell) cell.Value2)))
                app = xl
            Case "powerpoint"
                Dim pt As New PowerPoint.Application
                Dim slides As List(Of PowerPoint.Slide) = pt.ActivePresentation.Slides
                ' A first slide always exists, and each empty line opens another one.
                slides.Add(New PowerPoint.Slide)
                For Each line As String In lines
                    If line = "" Then
                        slides.Add(New PowerPoint.Slide)
                    Else
                        Dim sh As New PowerPoint.Shape
                        sh.TextFrame.TextRange.Text = line
                        slides.Last.Shapes.Add(sh)
                    End If
                Next
                ' Only shapes are printed, so the empty lines that split slides vanish from the
                ' output: "a", "", "b" prints "a" and "b".
                document = Function() slides.SelectMany(Function(sl) sl.Shapes).Select(Function(sh) sh.TextFrame.TextRange.Text)
                app = pt
            Case "access"
                app = New Access.Application
                ' Access holds no document here, so only the button line is printed.
                document = Function() New String() {}
            Case Else
                Return Usage()
        End Select

        ' CreateObject finds the add-in by its ProgID, so it must be registered for COM.
        Dim addIn As IDTExtensibility2 = CreateObject("Monconv4Office.Connect")
        Dim custom As Array = New Object() {}
        ' The same empty array is passed by reference to every add-in call.
        addIn.OnConnection(app, ext_ConnectMode.ext_cm_Startup, Nothing, custom)
        addIn.OnStartupComplete(custom)
        ' The call is late-bound because app is Object. Controls looks the button up by caption
        ' and throws an ArgumentException if no button is captioned Monconv.
        Dim button As CommandBarButton = app.CommandBars("Standard").Controls("Monconv")
        Console.WriteLine(button.Caption & ": " & button.TooltipText)
        button.Execute()
        ' document is evaluated only now, after the button ran, so it reads the converted text.
        For Each line As String In document()
            Console.WriteLine(line)
        Next
        addIn.OnBeginShutdown(custom)
        addIn.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, custom)
        Return 0
    End Function

    Function Usage() As Integer
        Console.WriteLine("usage: Example.exe word|excel|powerpoint|access <UTF-8 text file>")
        Return 1
    End Function

End Module
