Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Text

''' <summary>
''' Valid only while the CheckBox named by ControlToValidate is checked.
''' </summary>
Public Class CheckboxValidator
    Inherits BaseValidator

    ''' <summary>
    ''' Returning True skips the base check that the target exposes a validation property, which
    ''' CheckBox does not.
    ''' </summary>
    Protected Overrides Function ControlPropertiesValid() As Boolean
        ' nothing to specifically check here
        Return True
    End Function

    Protected Overrides Function EvaluateIsValid() As Boolean
        Return EvaluateIsChecked()
    End Function

    Protected Function EvaluateIsChecked() As Boolean
        ' Get the Checkbox by looking up the ControlToValidate ID
        Dim chk As CheckBox = CType(FindControl(ControlToValidate), CheckBox)

        ' Check to see if it's checked
        Return chk.Checked
    End Function

#Region "Client Script"
    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
        ' Only the client script depends on this. EvaluateIsValid still runs on the server.
        If EnableClientScript Then
            ClientScript()
        End If

        MyBase.OnPreRender(e)
    End Sub

    Protected Sub ClientScript()
        ' first, lets give our validator span an evaluationfunction
        ' expando property ... and pass the value for a client-side
        ' JavaScript function name that will tell the client that
        ' this validator is valid ...
        Page.ClientScript.RegisterExpandoAttribute(ClientID, "evaluationfunction", "cb_verify")

        ' here we just write the client-side function which
        ' returns true if the checkbox is checked ...
        ' otherwise it returns false ... 
        Dim sb As New System.Text.StringBuilder

        sb.Append("<script language='javascript'>")
        sb.Append(vbCrLf)
        sb.Append(vbCrLf)
        sb.Append("function cb_verify(val) {")
        sb.Append(vbCrLf)
        ' Reads the controltovalidate of the validator span passed in to reach the checkbox, so
        ' the one function serves every validator on the page.
        sb.Append("var val = document.all[val.controltovalidate];")
        sb.Append(vbCrLf)
        sb.Append("if ( val != null ) {")
        sb.Append(vbCrLf)
        sb.Append("if (val.tagName == 'INPUT') {")
        sb.Append(vbCrLf)
        sb.Append("if ( val.checked ) {")
        sb.Append(vbCrLf)
        sb.Append(vbCrLf)
        sb.Append("return true;")
        sb.Append(vbCrLf)
        sb.Append("}")
        sb.Append(vbCrLf)
        sb.Append("}")
        sb.Append(vbCrLf)
        sb.Append(vbCrLf)
        sb.Append(vbCrLf)
        sb.Append("return false;")
        sb.Append(vbCrLf)
        sb.Append("}")
        sb.Append(vbCrLf)
        sb.Append("}")
        sb.Append(vbCrLf)
        sb.Append("</script>")

        ' The fixed key means the block is written once per page, however many validators exist.
        Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), "RBLScript", sb.ToString())
    End Sub
#End Region

End Class
