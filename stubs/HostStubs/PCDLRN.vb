' Stand-in for the measuring host's automation library (namespace PCDLRN), which is the host's own
' and not to be had here. It holds only the members the program calls. The part programs that the
' running host has open are text files in the host stand-in folder (see PCDConnect.vb and
' README.md): each line of one is a command or an item of its report window.
Imports System.IO

Namespace PCDLRN

    ''' <summary>A 1-based list, as the host's collections are.</summary>
    Public Class OneBasedList(Of T)
        Protected ReadOnly Items As New List(Of T)

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As T
            Get
                Return Items(index - 1)
            End Get
        End Property

        Friend Sub Add(ByVal value As T)
            Items.Add(value)
        End Sub
    End Class

    ''' <summary>The running host, with the part programs it has open; the first is the active one.</summary>
    Public Class Application
        Public Property Visible As Boolean = True
        Public ReadOnly Property Parts As New Parts

        Public ReadOnly Property ActivePartProgram As PartProgram
            Get
                Return If(Parts.Count > 0, Parts.Item(1), Nothing)
            End Get
        End Property
    End Class

    Public Class Parts
        Inherits OneBasedList(Of PartProgram)
    End Class

    ''' <summary>
    ''' A part program read from its file. Each line is one of, with fields split by "|":
    ''' LoadProbe|probe id; Alignment|startup command|external id; Assignment|left side|right side;
    ''' Command|object type|field type|text; and, for the report window, Template|master template
    ''' path; Page; Control|object type|path (a control on the last page). Other lines are skipped.
    ''' </summary>
    Public Class PartProgram
        Public ReadOnly Property FullName As String
        Public ReadOnly Property Commands As New Commands
        Public ReadOnly Property ReportWindow As New ReportWindow

        Public Sub New(ByVal fileName As String)
            FullName = Path.GetFullPath(fileName)
            For Each line As String In File.ReadAllLines(FullName)
                Dim fields() As String = line.Split("|"c)
                Select Case fields(0)
                    Case "LoadProbe"
                        Commands.Add(New Command With {.LoadProbeCommand = New LoadProbe With {.ProbeID = fields(1)}})
                    Case "Alignment"
                        Commands.Add(New Command With {.AlignmentCommand = New AlignCmnd With {.StartupCmd = fields(1), .ExternalID = fields(2)}})
                    Case "Assignment"
                        Commands.Add(New Command With {.ObType = 76, .FlowControlCommand = New FlowControlCmd(fields(1), fields(2))})
                    Case "Command"
                        Commands.Add(New Command With {.ObType = CInt(fields(1)), .FieldType = CInt(fields(2)), .Text = fields(3)})
                    Case "Template"
                        ReportWindow.MasterTemplatePath = fields(1)
                    Case "Page"
                        ReportWindow.Pages.Add(New Page)
                    Case "Control"
                        ReportWindow.Pages.Item(ReportWindow.Pages.Count).ReportControls.Add(New ReportControl With {.ObType = CInt(fields(1)), .Path = fields(2)})
                End Select
            Next
        End Sub
    End Class

    Public Class Commands
        Inherits OneBasedList(Of Command)
    End Class

    ''' <summary>The field types that GetText reads; only their numbers are used.</summary>
    Public Enum ENUM_FIELD_TYPES
        DATA_SET_FILE = 152
        REPORT_FILE = 245
    End Enum

    Public Class Command
        Public Property ObType As Integer
        Public Property LoadProbeCommand As LoadProbe
        Public Property AlignmentCommand As AlignCmnd
        Public Property FlowControlCommand As FlowControlCmd
        Friend Property FieldType As Integer
        Friend Property Text As String

        Public ReadOnly Property IsLoadProbe As Boolean
            Get
                Return LoadProbeCommand IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property IsAlignment As Boolean
            Get
                Return AlignmentCommand IsNot Nothing
            End Get
        End Property

        ''' <summary>The command's text in the given field, or "" when it has none there.</summary>
        Public Function GetText(ByVal fieldType As ENUM_FIELD_TYPES, ByVal index As Integer) As String
            Return If(CInt(fieldType) = Me.FieldType, Text, "")
        End Function
    End Class

    Public Class LoadProbe
        Public Property ProbeID As String
    End Class

    Public Class AlignCmnd
        Public Property StartupCmd As String
        Public Property ExternalID As String
    End Class

    Public Class FlowControlCmd
        Private ReadOnly _left As String
        Private ReadOnly _right As String

        Public Sub New(ByVal left As String, ByVal right As String)
            _left = left
            _right = right
        End Sub

        Public Function GetLeftSideOfAssignment() As String
            Return _left
        End Function

        Public Function GetRightSideOfAssignment() As String
            Return _right
        End Function
    End Class

    Public Class ReportWindow
        Public Property MasterTemplatePath As String
        Public ReadOnly Property Pages As New Pages

        ''' <summary>The host writes the part program's name into its report; the stand-in shows no report.</summary>
        Public Sub WritePGMName()
        End Sub
    End Class

    Public Class Pages
        Inherits OneBasedList(Of Page)
    End Class

    Public Class Page
        Public ReadOnly Property ReportControls As New ReportControls
    End Class

    Public Class ReportControls
        Inherits OneBasedList(Of ReportControl)
    End Class

    Public Interface IReportLiteralActiveX
        Property Path As String
    End Interface

    Public Class ReportControl
        Implements IReportLiteralActiveX

        Public Property ObType As Integer
        Public Property Path As String Implements IReportLiteralActiveX.Path
    End Class

End Namespace
