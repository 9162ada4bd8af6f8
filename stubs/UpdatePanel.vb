Imports System.Web.UI

Namespace Stubs
    ' Stand-in for ASP.NET 4's UpdatePanel, which takes plain attributes such as style; Mono's refuses them.
    ' Web.config names this namespace for the asp prefix; the attributes are rendered on the panel's element.
    Public Class UpdatePanel
        Inherits System.Web.UI.UpdatePanel
        Implements IAttributeAccessor

        Private ReadOnly _attributes As New Dictionary(Of String, String)

        Public Function GetAttribute(ByVal key As String) As String Implements IAttributeAccessor.GetAttribute
            Return If(_attributes.ContainsKey(key), _attributes(key), Nothing)
        End Function

        Public Sub SetAttribute(ByVal key As String, ByVal value As String) Implements IAttributeAccessor.SetAttribute
            _attributes(key) = value
        End Sub

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            For Each attribute In _attributes
                writer.AddAttribute(attribute.Key, attribute.Value)
            Next
            MyBase.Render(writer)
        End Sub
    End Class
End Namespace
