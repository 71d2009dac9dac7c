''' <summary>
''' The rows that fill one field's combo, as a field-definition reply carries them:
''' &lt;ObjDataRef fldname="FIELD"&gt;&lt;ObjData&gt;…&lt;/ObjData&gt;…&lt;/ObjDataRef&gt; under the root,
''' each ObjData a row with VALUE, DISPLAY and EN_DISPLAY entries.
''' </summary>
Public Class ObjDataRef
    ''' <summary>The field (FLDMASTER.FLDNAME) whose combo the rows fill.</summary>
    Public Property FieldName As String
    ''' <summary>The ObjData rows.</summary>
    Public Property Rows As XmlNodeList
End Class

''' <summary>
''' Reads the combo rows that a field-definition reply carries.
''' </summary>
Public Class ObjectDataRefHelper
    ''' <summary>Returns one ObjDataRef for each ObjDataRef element under the document's root.</summary>
    Public Shared Function GetListObjDataRef(ByVal pv_xmlDocument As XmlDocument) As List(Of ObjDataRef)
        Dim v_lstRefs As New List(Of ObjDataRef)
        For Each v_xmlRef As XmlElement In pv_xmlDocument.SelectNodes("/ObjectMessage/ObjDataRef")
            v_lstRefs.Add(New ObjDataRef With {.FieldName = v_xmlRef.GetAttribute("fldname"), .Rows = v_xmlRef.SelectNodes("ObjData")})
        Next
        Return v_lstRefs
    End Function
End Class
