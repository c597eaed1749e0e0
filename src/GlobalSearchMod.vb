Imports System.Web.UI
Imports IGWebAppSecure
Module GlobalSearchMod
	'' Global search string exclusion list variable.
	Friend strExcludeList As String = "\s[^ ]\s|\s(is|are|was|were|the|of|to|from|where|what|when|why|how|this|these|that|those)\s"
	''' <summary>
	''' Matches any one character outside the allowed set.
	''' </summary>
	Friend strExcludeChar As String = "[^a-zA-Z0-9%_':\/\\#$&""@+\- .]"
	Public Function IsInfiniteLoop(ByRef iCounter As Integer, Optional ByRef strError As String = "", Optional ByVal iTries As Integer = 10) As Boolean
		Return _IsInfiniteLoop(iCounter, strError, iTries)
	End Function

	Public Function ScriptQuotes(ByVal value As String) As String
		' Backslashes are doubled before quotes are escaped; the other order would also double the
		' backslash added for each quote. Example: O'Ne\il becomes O\'Ne\\il.
		Return Replace(Replace(value, "\", "\\"), "'", "\'")
	End Function
	Friend Sub ModuleLog(ByVal strData As String, Optional ByVal NotifySeverityLevel As modLogging.SeverityLvl = modLogging.SeverityLvl.ErrorNotify, Optional ByVal ForceLogToTxtFile As Boolean = False, Optional ByVal ForceDoNotLogToDB As Boolean = False)
		modLogging.Log("GlobalSearch", strData, NotifySeverityLevel, ForceLogToTxtFile, ForceDoNotLogToDB)
	End Sub

	''' <summary>
	''' Initialize application settings.
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function InitApp() As String
		Return _InitApp()
	End Function
	''' <summary>
	''' Reinitialize application settings.
	''' </summary>
	''' <param name="_ConnStr"></param>
	''' <remarks></remarks>
	Public Sub ReInitApp(ByVal _ConnStr As String)
		_ReInitApp(_ConnStr)
	End Sub
    Friend Sub AssignDDLValue(ByVal Value As Object, ByRef DDL As WebControls.ListControl, Optional ByVal AddIfNotPresent As Boolean = True, Optional ByVal Text As String = "", Optional ByVal Index As Integer = 0)
        ' Setting a value absent from the list raises an error. Only error 5 with AddIfNotPresent
        ' inserts the item; every other case is swallowed and the selection stays as it was.
        On Error GoTo L0
        DDL.SelectedValue = NZStr(Value)
        Exit Sub
L0:
        If AddIfNotPresent Then

            Select Case Err.Number
                Case 5
                    '-- Validate index first.
                    Index = Math.Max(Math.Min(Index, DDL.Items.Count), 0)
                    '-- Text not available.
                    DDL.Items.Insert(Index, New WebControls.ListItem(IIf(Len(Text) > 0, Text, NZStr(Value)), NZStr(Value)))
                    DDL.SelectedIndex = Index
            End Select

        End If
    End Sub
    ''' <summary>
    ''' Detect a possible infinite loop.
    ''' </summary>
    ''' <param name="iCounter">Pass a variable that will handle the counter.</param>
    ''' <param name="iTries">Number of tries.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function _IsInfiniteLoop(ByRef iCounter As Integer, ByRef strError As String, ByVal iTries As Integer) As Boolean
        iCounter += 1
        ' With the default of 10 tries, the tenth call returns True. The counter then resets to 0
        ' so the next run starts fresh.
        If iCounter >= iTries Then
            strError &= "Infinite loop detected. Please contact the programmer immediately!<br>"
            iCounter = 0
            _IsInfiniteLoop = True
        End If
    End Function
	''' <summary>
	''' Initialize application settings.
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function _InitApp() As String
		' A missing "CydeVio" entry is swallowed: strConnStr stays Nothing, no settings are
		' loaded and Nothing is returned.
		On Error Resume Next
		Dim strConnStr As String = System.Configuration.ConfigurationManager.ConnectionStrings.Item("CydeVio").ConnectionString
		_InitApp(strConnStr)
		Return strConnStr
	End Function
	''' <summary>
	''' Reinitialize application settings.
	''' </summary>
	''' <param name="_ConnStr"></param>
	''' <remarks></remarks>
	Private Sub _ReInitApp(ByVal _ConnStr As String)
		modData.ConnStr = _ConnStr
		_InitApp(_ConnStr)
	End Sub
	''' <summary>
	''' Initialize application settings.
	''' </summary>
	''' <param name="_ConnStr"></param>
	''' <remarks></remarks>
	Private Sub _InitApp(ByVal _ConnStr As String)
		Dim r As DataRow
		Dim strSQL As String
		Dim dt As DataTable

		' An empty connection string keeps the default patterns.
		If Len(_ConnStr) > 0 Then

			modLogging.LogDir = System.Configuration.ConfigurationManager.AppSettings.Item("LogPath")

			strSQL = "SELECT LookupKey, Description FROM tblMainLookup WHERE LookupCat = " & SQLQuotes("AppSettings", DBType.DBStringN)

			dt = New DataTable
			ExecSQLDRCustom(strSQL, dt, _ConnStr)

			For Each r In dt.Rows
				Select Case UCase(NZStr(r.Item("LookupKey")))
					Case "STREXCLUDELIST"
						strExcludeList = NZStr(r.Item("Description"))
					Case "STREXCLUDECHAR"
						strExcludeChar = NZStr(r.Item("Description"))
				End Select
			Next

		End If

	End Sub
End Module
