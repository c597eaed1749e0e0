' Stand-in for iCheckBoxList of the maker's iControls library.
Imports System.Web.UI.WebControls

Public Class iCheckBoxList
    Inherits CheckBoxList

    Public Property ConnectionString As String
    Public Property SQLString As String

    Public Sub Populate(ByVal AddFirst As Boolean, Optional ByVal Text As String = "", Optional ByVal Value As String = "")
        ListFill.Populate(Me, ConnectionString, SQLString, AddFirst, Text, Value)
    End Sub

    Public Sub SelectAll()
        For Each item As ListItem In Items
            item.Selected = True
        Next
    End Sub

    ''' <summary>The checked values joined with Separator.</summary>
    Public Function SelectedValues(ByVal Separator As String) As String
        Return String.Join(Separator, (From item As ListItem In Items Where item.Selected Select item.Value).ToArray())
    End Function
End Class
