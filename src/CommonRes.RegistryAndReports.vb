Option Compare Text

Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports Microsoft
Imports Microsoft.Win32

Imports System.Reflection
Imports Newtonsoft
Imports Newtonsoft.Json

Partial Public Module CommonRes
	''' <summary>
	''' Combines the allow and deny flags of every role row that grants the current user access to
	''' the module. The allow bits of all rows are ORed, the deny bits are ORed, and any denied bit
	''' is then cleared before the result is mapped to a one-letter code. E.g. rows with Allow 3 and
	''' 4 and Deny 1 give 7 And Not 1 = 6, which returns "Y".
	''' </summary>
	Public Function GetUserModuleRights(moduleID As Integer) As String
		Dim qs As String = "SELECT rma.Allow, rma.[Deny] FROM EmployeeRole er
JOIN EmployeeRoleItemAccess rma ON rma.EmployeeRoleID=er.ID
JOIN SystemModule sm ON sm.ID=rma.SystemItemID
WHERE sm.ID=@PARAM0
AND exact.IsInRole(@PARAM1, er.Code, 0)=1"
		' moduleID and the current user's employee ID are passed in the same order as @PARAM0 and
		' @PARAM1 appear in the query text.
		Dim tb As DataTable = MSSqlHelper.GlobalMSSqlHelper.LoadDataTable(qs, False, moduleID, CurrentUser.EmployeeID)
		' Both start at 0, so a user with no matching role rows gets "N".
		Dim allow, deny As Integer
		For Each row As DataRow In tb.Rows
			allow = allow Or GetInt(row("Allow"))
			deny = deny Or GetInt(row("Deny"))
		Next
		' A bit set in any row's Deny removes that bit even if another role allows it, so deny
		' always wins over allow.
		allow = allow And Not (deny)
		' Each pair of cases differs only in bit 0, so bit 0 changes the letter only when no
		' higher bit is set. E.g. 4 and 5 both give "A", while 1 alone gives "R".
		Select Case allow
			Case 0
				Return "N"
			Case 1
				Return "R"
			Case 2, 3
				Return "U"
			Case 4, 5
				Return "A"
			Case 6, 7
				Return "Y"
			Case 8, 9
				Return "D"
			Case 10, 11
				Return "X"
			Case 12, 13
				Return "Z"
			Case 14, 15
				Return "F"
			Case Else

		End Select
	End Function
	''' <summary>
	''' Builds the adapter's UPDATE and INSERT commands from the table's own columns, so the column
	''' order in tb decides the parameter numbers. Each parameter is bound to its column through
	''' SourceColumn. Table and key names go into the text as they are, while column names are
	''' bracketed. Both commands run on the given connection and transaction.
	''' </summary>
	Public Sub SetUpdateCommands(da As SqlDataAdapter, tb As DataTable, strPK As String, Conn As SqlConnection, Trans As SqlTransaction)
		Dim param As SqlParameter
		Dim cmdUpdate As New SqlCommand
		Dim cmdInsert As New SqlCommand
		Dim sQuery As String = "UPDATE " & tb.TableName & " SET "
		' Starts at -1 so the first column gets @PARAM0 and each parameter number equals the
		' column's position.
		Dim i As Integer = -1
		For Each dc As DataColumn In tb.Columns
			i = i + 1
			If i = 0 Then
				' E.g. columns ID and Name on table T give "UPDATE T SET
				' [ID]=@PARAM0,[Name]=@PARAM1".
				sQuery = sQuery & "[" & dc.ColumnName & "]=@PARAM" & i
			Else
				sQuery = sQuery & ",[" & dc.ColumnName & "]=@PARAM" & i
			End If
			' Only the name and source column are set, so each parameter's SQL type is inferred
			' from the row value when the adapter runs.
			param = New SqlParameter
			param.ParameterName = "@PARAM" & i
			param.SourceColumn = dc.ColumnName
			cmdUpdate.Parameters.Add(param)
		Next

		' The row is located by its primary key as loaded, so an edit that changes the key still
		' updates the old row.
		sQuery = sQuery & " WHERE [" & strPK & "]=@ORIGINAL_KEY"

		param = New SqlParameter
		param.ParameterName = "@ORIGINAL_KEY"
		' strPK must name a column of tb. The key's SQL type is chosen from the .NET type name of
		' that column.
		param.SqlDbType = SystemToSQLType(tb.Columns(strPK).DataType.Name)
		param.SourceColumn = strPK
		param.Direction = ParameterDirection.Input
		' Reading the Original version is what lets a changed key still find the stored row.
		param.SourceVersion = DataRowVersion.Original
		cmdUpdate.Parameters.Add(param)

		cmdUpdate.CommandText = sQuery
		cmdUpdate.Connection = Conn
		cmdUpdate.Transaction = Trans

		da.UpdateCommand = cmdUpdate


		' The column list and the VALUES list are built in two passes over the same column order,
		' so the nth @PARAM lines up with the nth column name.
		sQuery = "INSERT INTO " & tb.TableName & "("
		i = -1
		For Each dc As DataColumn In tb.Columns
			i = i + 1
			If i = 0 Then
				sQuery = sQuery & "[" & dc.ColumnName & "]"
			Else
				sQuery = sQuery & ",[" & dc.ColumnName & "]"
			End If
		Next
		sQuery = sQuery & ") VALUES ("
		i = -1
		For Each dc As DataColumn In tb.Columns
			i = i + 1
			If i = 0 Then
				sQuery = sQuery & "@PARAM" & i
			Else
				sQuery = sQuery & ",@PARAM" & i
			End If
			' The insert gets its own parameter objects, because an SqlParameter can belong to
			' only one command's collection.
			param = New SqlParameter
			param.ParameterName = "@PARAM" & i
			param.SourceColumn = dc.ColumnName
			cmdInsert.Parameters.Add(param)
		Next
		sQuery = sQuery & ")"

		cmdInsert.CommandText = sQuery
		cmdInsert.Connection = Conn
		cmdInsert.Transaction = Trans

		da.InsertCommand = cmdInsert

	End Sub
	''' <summary>
	''' Steps a "yy-MM" text back one month. Only characters 0-1 and those from position 3 on are
	''' read, so position 2 is a separator. E.g. "00-01" gives month 0, which becomes 12, and year
	''' -1, which becomes 99, so the result is "99-12".
	''' </summary>
	Public Function PrevYP(strYP As String) As String
		Dim mm As Integer = Val(strYP.Substring(3))
		Dim yy As Integer = Val(strYP.Substring(0, 2))
		mm = mm - 1
		If mm = 0 Then
			mm = 12
			yy = yy - 1
			If yy = -1 Then yy = 99
		End If
		' After the wrap, mm is between 1 and 12, so Int((mm - 1) / 12) is 0 and the year and
		' month pass through unchanged.
		Dim yy2 As Integer = yy + Int((mm - 1) / 12)
		Return yy2.ToString("00") + "-" + (mm - Int((mm - 1) / 12) * 12).ToString("00")
	End Function
	''' <summary>
	''' E.g. "99-12" gives mm 13 and Int(12 / 12) = 1, so the year is 100 Mod 100 = 0 and the month
	''' is 13 - 12 = 1, giving "00-01".
	''' </summary>
	Public Function NextYP(strYP As String) As String
		Dim mm As Integer = Val(strYP.Substring(3))
		Dim yy As Integer = Val(strYP.Substring(0, 2))
		mm = mm + 1
		Dim yy2 As Integer = (yy + Int((mm - 1) / 12)) Mod 100
		Return yy2.ToString("00") + "-" + (mm - Int((mm - 1) / 12) * 12).ToString("00")
	End Function
	''' <summary>
	''' Shifts the date four months ahead before formatting, e.g. 15 Sep 2023 becomes Jan 2024 and
	''' gives "24-01".
	''' </summary>
	Public Function DateToYP(dt As Date) As String
		Return dt.AddMonths(4).ToString("yy-MM")
	End Function
	''' <summary>
	''' Same format with no shift. A Nothing date, which is DateTime.MinValue, gives Nothing.
	''' </summary>
	Public Function DateToYP2(dt As Date) As String
		If dt = Nothing Then
			Return Nothing
		Else
			Return dt.ToString("yy-MM")
		End If
	End Function
	''' <summary>
	''' Two-digit years above 50 are read as 19xx and the rest as 20xx. E.g. "24-01" gives 1 Jan
	''' 2024, then 1 Oct 2023 after going back three months, then 30 Sep 2023 after going back one
	''' day.
	''' </summary>
	Public Function YPToDate(yp As String) As Date
		If yp = Nothing Then
			Return Nothing
		End If
		Dim yy As Integer = yp.Substring(0, 2)
		Dim mm As Integer = yp.Substring(3, 2)
		If yy > 50 Then
			yy = yy + 1900
		Else
			yy = yy + 2000
		End If
		Dim dt As Date = New Date(yy, mm, 1)
		dt = dt.AddMonths(-3)
		dt = dt.AddDays(-1)
		Return dt
	End Function
	''' <summary>
	''' Returns the last day of the given month, e.g. "24-02" gives 1 Mar 2024 minus a day, which is
	''' 29 Feb 2024.
	''' </summary>
	Public Function YPToDate2(yp As String) As Date
		If yp = Nothing Then
			Return Nothing
		End If
		Dim yy As Integer = yp.Substring(0, 2)
		Dim mm As Integer = yp.Substring(3, 2)
		If yy > 50 Then
			yy = yy + 1900
		Else
			yy = yy + 2000
		End If
		Dim dt As Date = New Date(yy, mm, 1).AddMonths(1)
		dt = dt.AddDays(-1)
		Return dt
	End Function
#Region "Registry"
#Region "Form positions"
	''' <summary>
	''' Depth-first search that checks a control's children before its later siblings and returns
	''' the first name match, or Nothing if no control matches. Option Compare Text makes the name
	''' test case-insensitive.
	''' </summary>
	Public Function FindControl(parent As Windows.Forms.Control, strName As String) As Windows.Forms.Control
		Dim c, found As Windows.Forms.Control
		For Each c In parent.Controls
			If c.Name = strName Then Return c
			If c.Controls.Count > 0 Then
				found = FindControl(c, strName)
				If Not IsNothing(found) Then Return found
			End If
		Next
		Return Nothing
	End Function
	''' <summary>
	''' Minimized forms are skipped so their shrunken bounds are never stored. Only forms with no
	''' parent control are saved, which is the same test LoadFormPos uses. Values go under
	''' RegistryPath plus strName in the current user's hive.
	''' </summary>
	Public Sub SaveFormPos(frm As Form, strName As String)
		If frm.WindowState = FormWindowState.Minimized Then Exit Sub
		Dim rkey As RegistryKey
		If frm.Parent Is Nothing Then
			rkey = Registry.CurrentUser.OpenSubKey(RegistryPath + strName, True)
			If rkey Is Nothing Then rkey = Registry.CurrentUser.CreateSubKey(RegistryPath + strName)
			' For a maximized form, Width and Height are not written, so the last normal size kept
			' in the key survives for LoadFormPos.
			If frm.WindowState = FormWindowState.Maximized Then
				rkey.SetValue("Maximized", 1)
				rkey.SetValue("Left", frm.Left)
				rkey.SetValue("Top", frm.Top)
			Else
				rkey.SetValue("Maximized", 0)
				rkey.SetValue("Left", frm.Left)
				rkey.SetValue("Top", frm.Top)
				rkey.SetValue("Width", frm.Width)
				rkey.SetValue("Height", frm.Height)
			End If
			' Extra layout is chosen by strName. These names must match the branches in
			' LoadFormPos for the values to be read back.
			If strName = "Launcher" Then
				Dim xControl As Windows.Forms.Control = FindControl(frm, "TreeView1")
				If xControl IsNot Nothing Then
					For Each node As Windows.Forms.TreeNode In DirectCast(xControl, Windows.Forms.TreeView).Nodes
						If node.ImageIndex = -1 Or node.ImageIndex = 0 Then
							' The value name is the node's index and the value is its expanded
							' state. Only top-level nodes with image index -1 or 0 are stored.
							rkey.SetValue(node.Index, node.IsExpanded)
						End If
					Next
				End If

			ElseIf strName = "BaseSched" Then
				Dim xControl As Windows.Forms.Control = FindControl(frm, "Panel2")
				If xControl IsNot Nothing Then rkey.SetValue("Panel2", xControl.Width)
				xControl = FindControl(frm, "grdSchd")
				If xControl IsNot Nothing Then rkey.SetValue("grdSchd", xControl.Height)
			ElseIf strName = "OperLog" Or strName = "OperLog2" Then
				Dim xControl As Windows.Forms.Control = FindControl(frm, "Panel2")
				If xControl IsNot Nothing Then rkey.SetValue("Panel2", xControl.Width)
				xControl = FindControl(frm, "Panel4")
				If xControl IsNot Nothing Then rkey.SetValue("Panel4", xControl.Height)
			ElseIf strName = "OrderRequirements.frmOrderRequirements" Then
				' These controls are used as SplitContainers, so the splitter distance is stored
				' rather than a width or height.
				Dim xControl As Windows.Forms.SplitContainer = FindControl(frm, "pnlMain")
				If xControl IsNot Nothing Then rkey.SetValue("pnlMain", xControl.SplitterDistance)
				xControl = FindControl(frm, "pnlSO")
				If xControl IsNot Nothing Then rkey.SetValue("pnlSO", xControl.SplitterDistance)
				xControl = FindControl(frm, "splitAlt")
				If xControl IsNot Nothing Then rkey.SetValue("splitAlt", xControl.SplitterDistance)
			End If
		End If
	End Sub
	''' <summary>
	''' Values are always written as strings. Any exception is swallowed, so a registry failure
	''' never reaches the caller.
	''' </summary>
	Public Sub SaveValueInRegistry(key As String, name As String, value As String)
		Try
			Dim rkey As RegistryKey
			key = RegistryPath + key
			rkey = Registry.CurrentUser.OpenSubKey(key, True)
			If rkey Is Nothing Then rkey = Registry.CurrentUser.CreateSubKey(key)
			rkey.SetValue(name, value)
		Catch ex As Exception
		End Try
	End Sub
	Public Sub DeleteRegistryValue(key As String, name As String)
		Dim rkey As RegistryKey
		key = RegistryPath + key
		rkey = Registry.CurrentUser.OpenSubKey(key, True)
		If rkey Is Nothing Then Exit Sub
		' Passing False means a missing value is ignored instead of raising an error.
		rkey.DeleteValue(name, False)
	End Sub
	Public Sub DeleteRegistryKey(keyParent As String, name As String)
		Dim rkey As RegistryKey
		keyParent = RegistryPath + keyParent
		rkey = Registry.CurrentUser.OpenSubKey(keyParent, True)
		If rkey Is Nothing Then Exit Sub
		' Removes the named subkey with all its children. Passing False means a missing subkey is
		' ignored.
		rkey.DeleteSubKeyTree(name, False)
	End Sub
	Public Function RegistryKeyExists(key As String) As Boolean
		key = RegistryPath + key
		Dim rkey As RegistryKey
		rkey = Registry.CurrentUser.OpenSubKey(key, False)
		If rkey IsNot Nothing Then Return True
		Return False
	End Function
	Public Function RegistryValueExists(key As String, valueName As String) As Boolean
		key = RegistryPath + key
		Dim rkey As RegistryKey = Registry.CurrentUser.OpenSubKey(key, False)
		If rkey IsNot Nothing Then Return rkey.GetValue(valueName) IsNot Nothing
		Return False
	End Function

	''' <summary>
	''' Returns "" when the key is missing or on error. A missing value inside an existing key comes
	''' back as Nothing.
	''' </summary>
	Public Function GetValueFromRegistry(key As String, name As String) As String
		Try
			key = RegistryPath + key
			Dim rkey As RegistryKey
			rkey = Registry.CurrentUser.OpenSubKey(key, False)
			If rkey Is Nothing Then Return ""
			Return rkey.GetValue(name)
		Catch ex As Exception
			Return ("")
		End Try
	End Function
	Public Function RegistryInt(key As String, name As String, Optional defaultValue As Integer = 0) As Integer
		Try
			Dim intVal As Integer
			key = RegistryPath + key
			Dim rkey As RegistryKey
			rkey = Registry.CurrentUser.OpenSubKey(key, False)
			If rkey Is Nothing Then Return defaultValue
			' The stored value is read as text, trimmed and parsed, so " 42 " gives 42. Text that
			' does not parse gives defaultValue.
			If rkey.GetValue(name) IsNot Nothing AndAlso Integer.TryParse(GetStr(rkey.GetValue(name)).Trim(), intVal) Then
				Return intVal
			End If
			Return defaultValue
		Catch ex As Exception
			Return defaultValue
		End Try
	End Function
	Public Function RegistryBool(key As String, name As String, Optional defaultValue As Boolean = False) As Boolean
		Try
			key = RegistryPath + key
			Dim rkey As RegistryKey
			rkey = Registry.CurrentUser.OpenSubKey(key, False)
			If rkey Is Nothing OrElse rkey.GetValue(name) Is Nothing Then Return defaultValue
			If rkey.GetValue(name) IsNot Nothing Then
				' The test is case-insensitive: 1/true/yes and 0/false/no are recognized, and any
				' other text falls through to defaultValue.
				Dim strVal = GetStr(rkey.GetValue(name)).ToLower
				If strVal = "1" OrElse strVal = "true" OrElse strVal = "yes" Then Return True
				If strVal = "0" OrElse strVal = "false" OrElse strVal = "no" Then Return False
			End If
			Return defaultValue
		Catch ex As Exception
			Return defaultValue
		End Try
	End Function
	Public Function RegistryDbl(key As String, name As String, Optional defaultValue As Double = 0) As Double
		Try
			Dim dblVal As Double
			key = RegistryPath + key
			Dim rkey As RegistryKey
			rkey = Registry.CurrentUser.OpenSubKey(key, False)
			If rkey Is Nothing Then Return defaultValue
			' Double.TryParse uses the current culture, so the decimal separator must match the
			' one the value was saved with.
			If rkey.GetValue(name) IsNot Nothing AndAlso Double.TryParse(GetStr(rkey.GetValue(name)).Trim(), dblVal) Then
				Return dblVal
			End If
			Return defaultValue
		Catch ex As Exception
			Return defaultValue
		End Try
	End Function
	Public Function RegistryStr(key As String, name As String, Optional defaultValue As String = "") As String
		Try
			key = RegistryPath + key
			Dim rkey As RegistryKey
			rkey = Registry.CurrentUser.OpenSubKey(key, False)
			If rkey Is Nothing Then Return defaultValue
			' GetValue's own default covers a missing value. On an exception, however, the result
			' is "" rather than defaultValue.
			Return rkey.GetValue(name, defaultValue)
		Catch ex As Exception
			Return ("")
		End Try
	End Function

	''' <summary>
	''' Reads back what SaveFormPos wrote. Registry values arrive as objects and are compared and
	''' converted implicitly.
	''' </summary>
	Public Sub LoadFormPos(frm As Form, strName As String)
		If frm.Parent IsNot Nothing Then Exit Sub
		Dim rkey As RegistryKey
		rkey = Registry.CurrentUser.OpenSubKey(RegistryPath + strName, True)
		If rkey Is Nothing Then Exit Sub
		If rkey.GetValue("Maximized") > 0 Then
			frm.Location = New Point(rkey.GetValue("Left"), rkey.GetValue("Top"))
			frm.WindowState = FormWindowState.Maximized
		Else
			' WindowState is set to Normal before Location and Size so the saved bounds apply to
			' the normal window.
			frm.WindowState = FormWindowState.Normal
			frm.Location = New Point(rkey.GetValue("Left"), rkey.GetValue("Top"))
			frm.Size = New Size(rkey.GetValue("Width"), rkey.GetValue("Height"))
		End If
		If strName = "BaseSched" Then
			Dim xControl As Windows.Forms.Control = FindControl(frm, "Panel2")
			' A missing value compares as 0, so the control keeps its designed size.
			If rkey.GetValue("Panel2") > 0 Then xControl.Width = rkey.GetValue("Panel2")
			xControl = FindControl(frm, "grdSchd")
			If rkey.GetValue("grdSchd") > 0 Then xControl.Height = rkey.GetValue("grdSchd")
		ElseIf strName = "OperLog" Or strName = "OperLog2" Then
			Dim xControl As Windows.Forms.Control = FindControl(frm, "Panel2")
			If rkey.GetValue("Panel2") > 0 And xControl IsNot Nothing Then xControl.Width = rkey.GetValue("Panel2")
			xControl = FindControl(frm, "Panel4")
			If rkey.GetValue("Panel4") > 0 And xControl IsNot Nothing Then xControl.Height = rkey.GetValue("Panel4")
		ElseIf strName = "OrderRequirements.frmOrderRequirements" Then
			Dim xControl As Windows.Forms.SplitContainer = FindControl(frm, "pnlMain")
			' The current splitter distance is passed as the default, so the designed layout stays
			' when nothing was saved.
			xControl.SplitterDistance = rkey.GetValue("pnlMain", xControl.SplitterDistance)
			xControl = FindControl(frm, "pnlSO")
			xControl.SplitterDistance = rkey.GetValue("pnlSO", xControl.SplitterDistance)
		End If

	End Sub
#End Region
#End Region
	''' <summary>
	''' Walks the LEFT JOIN segments of qs2, each running up to the next LEFT JOIN or the end of the
	''' text. It returns qs2 from the first segment whose upper-cased text is not already contained
	''' in qs1, together with everything after it. If no such segment is found, it returns "".
	''' </summary>
	Public Function ExtraSQL(qs1 As String, qs2 As String) As String
		Dim joinStart, joinEnd As Integer
		joinEnd = -1
		Dim alreadyJoined As Boolean
		Do
			joinStart = qs2.ToUpper.IndexOf("LEFT JOIN", joinStart + 1)
			joinEnd = qs2.ToUpper.IndexOf("LEFT JOIN", joinStart + 1)
			If joinStart < 0 Then Return ""
			If joinStart >= 0 And joinEnd < 0 Then joinEnd = qs2.Length
			Dim joinClause As String = qs2.ToUpper.Substring(joinStart, joinEnd - joinStart).Trim
			alreadyJoined = qs1.ToUpper.IndexOf(joinClause) >= 0
		Loop While joinStart > -1 And alreadyJoined
		Return qs2.Substring(joinStart)
	End Function
	''' <summary>
	''' Maps a .NET type Name to an SqlDbType. Every name not listed, e.g. Decimal, becomes VarChar.
	''' </summary>
	Public Function SystemToSQLType(strType As String) As SqlDbType
		Select Case strType
			Case "String"
				Return SqlDbType.VarChar
			Case "Int", "Int32", "Int16"
				Return SqlDbType.Int
			Case "Int64"
				Return SqlDbType.BigInt
			Case "Boolean"
				Return SqlDbType.Bit
			Case "Double", "Single"
				Return SqlDbType.Float
			Case "DateTime", "Date"
				Return SqlDbType.DateTime
			Case Else
				Return SqlDbType.VarChar
		End Select
	End Function
	''' <summary>
	''' Looks up the report's check query, adds the selection formula as an extra condition and
	''' returns the query's scalar result. The result is -1 when no check query exists or an SQL
	''' error occurs, and -2 when the count exceeds MaxRecords. SuppressFlag receives the
	''' SuppressMsg column.
	''' </summary>
	Public Function ReportCheckQuery(strReport As String, strSelectionFormula As String, ByRef SuppressFlag As Boolean, Conn As SqlConnection) As Integer
		Dim cmd As New SqlCommand, ret As Integer, strQ As String, ConnectionOpenedByMe As Boolean
		Dim maxRecords As Integer
		Try
			cmd.CommandText = "select CheckQuery,SuppressMsg,MaxRecords from tblSys_CheckQueries where ReportName=@ReportName"
			cmd.Parameters.AddWithValue("@ReportName", If(strReport, CObj(DBNull.Value)))
			' When the global helper has a transaction, the command joins it, so Conn must then be
			' that transaction's connection.
			If MSSqlHelper.GlobalMSSqlHelper.Transaction IsNot Nothing Then cmd.Transaction = MSSqlHelper.GlobalMSSqlHelper.Transaction
			cmd.Connection = Conn
			If cmd.Connection.State <> ConnectionState.Open Then
				cmd.Connection.Open()
				ConnectionOpenedByMe = True
			End If
			' Set before reading, so a report with no row, or an SQL error raised later, returns
			' -1.
			ret = -1
			Dim rdr As SqlDataReader = cmd.ExecuteReader
			If rdr.Read Then
				strQ = GetStr(rdr("CheckQuery"))
				SuppressFlag = GetBool(rdr("SuppressMsg"))
				maxRecords = GetInt(rdr("MaxRecords"))
			End If
			rdr.Close()
			' Clearing the parameters lets the same command object run the check query text.
			cmd.Parameters.Clear()
			If strQ = Nothing Then Return ret

			If strSelectionFormula <> Nothing Then
				' A "where" anywhere in the text, in any case, makes the formula be appended with
				' " and " instead of " where ".
				If InStr(strQ, "WheRe", CompareMethod.Text) > 0 Then
					cmd.CommandText = strQ & " and " & CrystalToSQL(strSelectionFormula)
				Else
					cmd.CommandText = strQ & " where " & CrystalToSQL(strSelectionFormula)
				End If
			Else
				cmd.CommandText = strQ
			End If
			ret = GetInt(cmd.ExecuteScalar)
			' A MaxRecords of 0 turns off the limit. E.g. with MaxRecords 500, a count of 750
			' returns -2.
			If ret > maxRecords And maxRecords > 0 Then ret = -2
		Catch ex As SqlException
			' Only SqlException is caught and shown. Any other exception propagates, after Finally
			' closes a connection this call opened.
			MsgBox(ex.Message, , "CheckQuery")
		Finally
			If ConnectionOpenedByMe Then Conn.Close()
		End Try

		Return ret
	End Function
	''' <summary>
	''' Turns a Crystal selection formula into SQL by plain text substitution. {T.F} becomes T.[F],
	''' double quotes become single quotes, and square brackets become parentheses.
	''' </summary>
	Public Function CrystalToSQL(strCrystal As String) As String
		Dim s As String = strCrystal
		s = s.Replace("[", "(")
		s = s.Replace("]", ")")
		s = s.Replace("{", "")
		s = s.Replace("}", "]")
		s = s.Replace(".", ".[")
		s = s.Replace("""", "'")
		' The regex is case-sensitive, so only a lowercase "date(" matches. E.g. "date(2024,5,1)"
		' becomes '5/1/2024'.
		For Each m As Match In Regex.Matches(s, "date\([^\)]+\)")
			Dim splDate() As String = m.Value.Substring(5, m.Value.Length - 6).Split(",")
			s = s.Replace(m.Value, "'" + splDate(1) + "/" + splDate(2) + "/" + splDate(0) + "'")
		Next
		Dim inPos, toPos As Integer
		Dim fieldName As String
		' toPos is found before " in " is replaced. It stays valid because " in " and " >= " have
		' the same length.
		inPos = s.IndexOf(" in ")
		toPos = s.IndexOf(" to ")
		If inPos >= 0 And toPos >= 0 Then
			fieldName = Trim(s.Substring(1, inPos - 1))
			' Rewrites the first "in X to Y" as ">= X and field <= Y", reusing the field name
			' taken from the text before " in ". It then blanks the first "(" and the first ")"
			' after that point.
			s = Left(s, inPos) & Replace(s, " in ", " >= ", inPos + 1, 1, CompareMethod.Text)
			s = Left(s, toPos) & Replace(s, " to ", " and " & fieldName & " <= ", toPos + 1, 1, CompareMethod.Text)
			s = Left(s, inPos) & Replace(s, "(", " ", inPos + 1, 1, CompareMethod.Text)
			s = Left(s, inPos) & Replace(s, ")", " ", inPos + 1, 1, CompareMethod.Text)
		End If
		Return s
	End Function
End Module
