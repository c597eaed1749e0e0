' Stand-in for iDropDownList of the maker's iControls library.
Imports System.Web.UI.WebControls

Public Class iDropDownList
    Inherits DropDownList

    Public Property ConnectionString As String
    Public Property SQLString As String

    Public Sub Populate(ByVal AddFirst As Boolean, Optional ByVal Text As String = "", Optional ByVal Value As String = "")
        ListFill.Populate(Me, ConnectionString, SQLString, AddFirst, Text, Value)
    End Sub
End Class
