' Shows one knowledge-base article on the first page load, chosen by the category, type and id
' query-string values. The category names an XML data file under the Bin folder. The resolved path
' must stay inside that folder; then an XPath query matches type and id, and the first match is
' written into spanKB. Load or parse errors are traced and replaced by a message.
Imports System.Xml
Imports System.IO

Partial Class showKB
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected ReadOnly Property Profile() As System.Web.Profile.DefaultProfile
        Get
            Return CType(Context.Profile, System.Web.Profile.DefaultProfile)
        End Get
    End Property

    Protected ReadOnly Property ApplicationInstance() As System.Web.HttpApplication
        Get
            Return Context.ApplicationInstance
        End Get
    End Property


    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Postbacks skip the lookup, so the article is read only on the first request.
        If Page.IsPostBack = False Then
            Call Me.listArticles(Request.QueryString("category"), Request.QueryString("type"), Request.QueryString("id"))
        End If
    End Sub


    Private Sub listArticles(ByVal strCategory As String, ByVal strType As String, ByVal strKBid As String)
        Dim strXMLFile As String = Server.MapPath(".") & "\Bin\Data_" & strCategory & ".xml"
        Try
            ' GetFullPath resolves ".." segments, so a category such as "..\x" yields a path
            ' outside Bin and the method returns with the span left as it was.
            Dim strBinFolder As String = Path.GetFullPath(Server.MapPath(".") & "\Bin") & Path.DirectorySeparatorChar
            strXMLFile = Path.GetFullPath(strXMLFile)
            If Not strXMLFile.StartsWith(strBinFolder, StringComparison.OrdinalIgnoreCase) Then
                Exit Sub
            End If
            Dim oXMLFile As System.IO.FileInfo = New System.IO.FileInfo(strXMLFile)
            If oXMLFile.Exists Then
                Dim doc As XmlDocument = New XmlDocument
                Dim SelectedNodes As XmlNodeList = Nothing

                doc.Load(strXMLFile)
                If doc.ChildNodes.Count > 0 Then
                    ' Both values go through XPathLiteral, so quotes in the query string cannot
                    ' break the expression.
                    SelectedNodes = doc.SelectNodes("//ProblemsData/problemtype[@type=" & XPathLiteral(strType) & " and @id=" & XPathLiteral(strKBid) & "]")
                    If Not SelectedNodes Is Nothing Then
                        If SelectedNodes.Count > 0 Then
                            Dim xNode As XmlNode = SelectedNodes.Item(0)
                            ' Attributes are read by position, not name: index 0 becomes the
                            ' question heading and index 2 the HTML body, so attribute order in
                            ' the XML file matters.
                            spanKB.InnerHtml = "<font size='4' color=""#008000""><b>Q. " & xNode.Attributes.Item(0).Value & "</b></font><br><br>" & xNode.Attributes.Item(2).Value
                            xNode = Nothing
                        Else
                            spanKB.InnerHtml = "<b>The requested knowledge base is not available!</b>"
                        End If
                    End If
                End If
                oXMLFile = Nothing
                SelectedNodes = Nothing
                Me.spanKB.Visible = True
            End If
        Catch ex As Exception
            System.Diagnostics.Trace.TraceError(ex.ToString())
            spanKB.InnerHtml = "<b>The requested knowledge base could not be read!</b>"
            Me.spanKB.Visible = True
        End Try

    End Sub

    Private Shared Function XPathLiteral(ByVal value As String) As String
        If value Is Nothing Then value = ""
        If Not value.Contains("'") Then Return "'" & value & "'"
        If Not value.Contains("""") Then Return """" & value & """"
        ' Used only when both quote kinds appear: it's"x becomes concat('it',"'",'s"x').
        Return "concat('" & value.Replace("'", "',""'"",'") & "')"
    End Function

End Class
