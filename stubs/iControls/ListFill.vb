' Stand-in for the maker's iControls library: what iDropDownList and iCheckBoxList share.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls

Friend Module ListFill
    ''' <summary>Binds the rows of SQL (value in column dvf, text in dtf); with AddFirst, (Text, Value) goes first.</summary>
    Friend Sub Populate(ByVal List As ListControl, ByVal ConnectionString As String, ByVal SQL As String, ByVal AddFirst As Boolean, ByVal Text As String, ByVal Value As String)
        Dim dt As New DataTable
        Using da As New SqlDataAdapter(SQL, ConnectionString)
            da.Fill(dt)
        End Using
        List.DataValueField = "dvf"
        List.DataTextField = "dtf"
        List.DataSource = dt
        List.DataBind()
        If AddFirst Then List.Items.Insert(0, New ListItem(Text, Value))
    End Sub
End Module
