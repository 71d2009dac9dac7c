' Stands in for the report engine's viewer control (CrystalDecisions.Windows.Forms, not to be had):
' a read-only text box showing the report its ReportSource holds, rendered as text.
Imports CrystalDecisions.CrystalReports.Engine

Namespace Windows.Forms
    Public Class CrystalReportViewer
        Inherits Global.System.Windows.Forms.TextBox

        Private mv_objReportSource As Object

        Public Sub New()
            Multiline = True
            [ReadOnly] = True
            ScrollBars = Global.System.Windows.Forms.ScrollBars.Both
            WordWrap = False
            Font = New Global.System.Drawing.Font(Global.System.Drawing.FontFamily.GenericMonospace, 9)
        End Sub

        ''' <summary>The ReportDocument to show; setting it renders the report into the box.</summary>
        Public Property ReportSource As Object
            Get
                Return mv_objReportSource
            End Get
            Set(ByVal Value As Object)
                mv_objReportSource = Value
                Text = If(TypeOf Value Is ReportDocument, CType(Value, ReportDocument).RenderText(), String.Empty)
            End Set
        End Property
    End Class
End Namespace
