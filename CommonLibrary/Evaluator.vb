''' <summary>
''' Evaluates the arithmetic text that the screens build from field values, e.g. "1000*2+(3)".
''' </summary>
Public Class Evaluator
    ''' <summary>
    ''' Returns the value of the expression (numbers, + - * / % and brackets), computed by the
    ''' expression engine of System.Data.
    ''' </summary>
    Public Function Eval(ByVal pv_strExpression As String) As Double
        Return CDbl(New System.Data.DataTable().Compute(pv_strExpression, String.Empty))
    End Function
End Class
