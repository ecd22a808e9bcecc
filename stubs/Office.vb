' A stand-in for Microsoft Office and its interop assemblies, which cannot be had here: only the
' members that the add-in and the example call, working on documents held in memory.

Namespace Extensibility
    Public Enum ext_ConnectMode
        ext_cm_AfterStartup = 0
        ext_cm_Startup = 1
    End Enum

    Public Enum ext_DisconnectMode
        ext_dm_HostShutdown = 0
        ext_dm_UserClosed = 1
    End Enum

    Public Interface IDTExtensibility2
        Sub OnConnection(ByVal Application As Object, ByVal ConnectMode As ext_ConnectMode, ByVal AddInInst As Object, ByRef custom As Array)
        Sub OnDisconnection(ByVal RemoveMode As ext_DisconnectMode, ByRef custom As Array)
        Sub OnAddInsUpdate(ByRef custom As Array)
        Sub OnStartupComplete(ByRef custom As Array)
        Sub OnBeginShutdown(ByRef custom As Array)
    End Interface
End Namespace

Namespace Microsoft.Office.Core
    Public Enum MsoControlType
        msoControlButton = 1
    End Enum

    Public Enum MsoButtonStyle
        msoButtonCaption = 2
    End Enum

    Public Enum MsoTriState
        msoTrue = -1
        msoFalse = 0
    End Enum

    ''' <summary>An application's command bars; each holds its "Standard" bar from the start.</summary>
    Public Class CommandBars
        Inherits List(Of CommandBar)

        Public Sub New()
            Add(New CommandBar("Standard"))
        End Sub

        Default Public Overloads ReadOnly Property Item(ByVal name As String) As CommandBar
            Get
                Return Find(Function(bar) bar.Name = name)
            End Get
        End Property
    End Class

    Public Class CommandBar
        Public ReadOnly Name As String
        Public ReadOnly Controls As New CommandBarControls

        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class CommandBarControls
        Inherits List(Of CommandBarButton)

        Default Public Overloads ReadOnly Property Item(ByVal caption As String) As CommandBarButton
            Get
                Dim control As CommandBarButton = Find(Function(button) button.Caption = caption)
                If control Is Nothing Then Throw New ArgumentException("No control has the caption " & caption)
                Return control
            End Get
        End Property

        ''' <summary>
        ''' Every argument is ignored and a button is always added, unlike Office, where Type
        ''' chooses the kind of control and Temporary decides whether it outlives the session.
        ''' </summary>
        Public Overloads Function Add(Optional ByVal Type As Object = Nothing, Optional ByVal Id As Object = Nothing, Optional ByVal Parameter As Object = Nothing, Optional ByVal Before As Object = Nothing, Optional ByVal Temporary As Object = Nothing) As CommandBarButton
            Dim button As New CommandBarButton With {.owner = Me}
            MyBase.Add(button)
            Return button
        End Function
    End Class

    Public Class CommandBarButton
        Public Caption, TooltipText, Tag, OnAction As String
        Public Style As MsoButtonStyle
        Public Visible As Boolean
        Friend owner As CommandBarControls

        Public Event Click(ByVal Ctrl As CommandBarButton, ByRef CancelDefault As Boolean)

        ''' <summary>Presses the button, as the user does.</summary>
        Public Sub Execute()
            RaiseEvent Click(Me, False)
        End Sub

        Public Sub Delete()
            owner.Remove(Me)
        End Sub
    End Class
End Namespace

Namespace Microsoft.Office.Interop.Word
    Public Class Application
        Public ReadOnly Property Name As String = "Microsoft Word"
        Public ReadOnly CommandBars As New Microsoft.Office.Core.CommandBars
        Public ActiveDocument As New Document
    End Class

    Public Class Document
        Public ReadOnly Content As New Range
        Public ReadOnly Paragraphs As New Paragraphs
    End Class

    ''' <summary>The document's paragraphs, counted from 1 as in Word.</summary>
    Public Class Paragraphs
        Inherits List(Of Paragraph)

        Default Public Shadows ReadOnly Property Item(ByVal index As Integer) As Paragraph
            Get
                Return MyBase.Item(index - 1)
            End Get
        End Property
    End Class

    Public Class Paragraph
        Public ReadOnly Range As New Range

        ''' <summary>A paragraph of this text, ending in the paragraph mark as in Word.</summary>
        Public Sub New(ByVal text As String)
            Range.Text = text & vbCr
        End Sub
    End Class

    Public Class Range
        Public Text As String
        Public ReadOnly Find As New Find
    End Class

    Public Class Find
        ''' <summary>A plain-text document holds no formatting to search for.</summary>
        Public Sub ClearFormatting()
        End Sub
    End Class
End Namespace

Namespace Microsoft.Office.Interop.Excel
    Public Class Application
        Public ReadOnly Property Name As String = "Microsoft Excel"
        Public ReadOnly CommandBars As New Microsoft.Office.Core.CommandBars
        Public Selection As New Range
    End Class

    ''' <summary>A cell, or the cells that For Each gives.</summary>
    Public Class Range
        Implements IEnumerable

        Public Value2 As Object
        Private ReadOnly cells As Range()

        Public Sub New(ParamArray cells As Range())
            Me.cells = cells
        End Sub

        Public ReadOnly Property HasFormula As Boolean
            Get
                ' A formula is recognised here by Value2 text starting with "=", unlike Excel,
                ' where a formula cell's Value2 holds the computed result and the formula is read
                ' from Formula.
                Return TypeOf Value2 Is String AndAlso Value2.StartsWith("=")
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            ' A range made without cells, such as the default Selection or a single cell,
            ' enumerates nothing, unlike Excel, where For Each over one cell yields that cell.
            Return cells.GetEnumerator()
        End Function
    End Class
End Namespace

Namespace Microsoft.Office.Interop.PowerPoint
    Public Class Application
        Public ReadOnly Property Name As String = "Microsoft PowerPoint"
        Public ReadOnly CommandBars As New Microsoft.Office.Core.CommandBars
        Public ActivePresentation As New Presentation
    End Class

    Public Class Presentation
        Public ReadOnly Slides As New List(Of Slide)
    End Class

    Public Class Slide
        Public ReadOnly Shapes As New List(Of Shape)
    End Class

    Public Class Shape
        ''' <summary>Nothing for a shape without text, such as a picture.</summary>
        Public TextFrame As New TextFrame

        Public ReadOnly Property HasTextFrame As Microsoft.Office.Core.MsoTriState
            Get
                Return If(TextFrame Is Nothing, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
            End Get
        End Property
    End Class

    Public Class TextFrame
        Public ReadOnly TextRange As New TextRange
    End Class

    Public Class TextRange
        Public Text As String
    End Class
End Namespace

Namespace Microsoft.Office.Interop.Access
    Public Class Application
        Public ReadOnly Property Name As String = "Microsoft Access"
        Public ReadOnly CommandBars As New Microsoft.Office.Core.CommandBars
    End Class
End Namespace
