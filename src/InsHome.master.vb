Imports System.Web.UI

Partial Public Class Insurance_InsHome
    Inherits System.Web.UI.MasterPage

    Protected WithEvents DoctorContentPlaceHolder As Global.System.Web.UI.WebControls.ContentPlaceHolder

    ' The pages' scripts use ASP.NET 4's client ids, such as DoctorContentPlaceHolder_btnconfirm.
    Protected Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
        DoctorContentPlaceHolder.ClientIDMode = ClientIDMode.Static
        SetPredictableIds(DoctorContentPlaceHolder)
    End Sub

    ' UpdatePanels keep AutoID: Mono's client script finds them by their unique ids.
    Private Sub SetPredictableIds(ByVal parent As Control)
        For Each child As Control In parent.Controls
            child.ClientIDMode = If(TypeOf child Is UpdatePanel, ClientIDMode.AutoID, ClientIDMode.Predictable)
            SetPredictableIds(child)
        Next
    End Sub
End Class
