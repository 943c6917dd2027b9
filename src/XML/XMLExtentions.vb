Option Compare Text

Imports System.Xml.Linq

Namespace XML
    Public Module XMLExtentions
        ''' <summary>Получение значения аттрибута, типа строка</summary>
        <System.Runtime.CompilerServices.Extension>
        Public Function GetString(element As XElement, attributeName As String, Optional defaultValue As String = "") As String
            ' Example: Title="!ReportTitle" asks SettingStr for ReportTitle, passing defaultValue
            ' along. Title="=Caption" calls Report.Formulas.Caption in the entry assembly.
            ' Title="Sales" returns Sales unchanged. A missing attribute gives defaultValue, but
            ' an empty one gives an empty string.
            If element.Attribute(attributeName) IsNot Nothing Then
                Dim sValue As String = element.Attribute(attributeName).Value
                If sValue.StartsWith("!") Then
                    Dim settingKey As String = sValue.Substring(1, sValue.Length - 1)
                    Return CommonRes.SettingStr(settingKey, defaultValue)
                ElseIf sValue.StartsWith("=") Then
                    Return GetValue(Of String)(sValue.Substring(1))
                Else
                    Return sValue
                End If
            Else
                Return defaultValue
            End If
        End Function

        ''' <summary>Получение исходного значения аттрибута</summary>
        <System.Runtime.CompilerServices.Extension>
        Public Function GetRawString(element As XElement, attributeName As String, Optional defaultValue As String = "") As String
            ' Returns the stored text, so '!' and '=' prefixes are not resolved.
            If element.Attribute(attributeName) IsNot Nothing Then
                Return element.Attribute(attributeName).Value
            Else
                Return defaultValue
            End If
        End Function


        ''' <summary>Установка значения аттрибута, типа строка</summary>
        <System.Runtime.CompilerServices.Extension>
        Public Sub SetString(element As XElement, attributeName As String, ByRef value As XmlAttributeValue(Of String), Optional defaultValue As String = "")
            ' Formula keeps the full prefixed text, so the source expression survives after Value
            ' is resolved. The object is created when it is missing. Unlike GetString, literals go
            ' through CommonRes.GetStr.
            If value Is Nothing Then
                value = New XmlAttributeValue(Of String)
            End If
            If element.Attribute(attributeName) IsNot Nothing Then
                Dim sValue As String = element.Attribute(attributeName).Value
                If sValue.StartsWith("!") Then
                    value.Formula = sValue
                    value.Value = CommonRes.SettingStr(sValue.Substring(1), defaultValue)
                ElseIf sValue.StartsWith("=") Then
                    value.Formula = sValue
                    value.Value = GetValue(Of String)(sValue.Substring(1))
                Else
                    value.Value = CommonRes.GetStr(sValue)
                End If
            Else
                value.Value = defaultValue
            End If
        End Sub

        ''' <summary>Установка значения аттрибута, типа строка</summary>
        <System.Runtime.CompilerServices.Extension>
        Public Sub SetString(element As XElement, attributeName As String, ByRef value As Object, Optional defaultValue As String = "")
            ' Late-bound twin of the typed overload: value is reached through Object, so any
            ' object passed in must expose Formula and Value at run time.
            If value Is Nothing Then
                value = New XmlAttributeValue(Of String)
            End If
            If element.Attribute(attributeName) IsNot Nothing Then
                Dim sValue As String = element.Attribute(attributeName).Value
                If sValue.StartsWith("!") Then
                    value.Formula = sValue
                    value.Value = CommonRes.SettingStr(sValue.Substring(1), defaultValue)
                ElseIf sValue.StartsWith("=") Then
                    value.Formula = sValue
                    value.Value = GetValue(Of String)(sValue.Substring(1))
                Else
                    value.Value = CommonRes.GetStr(sValue)
                End If
            Else
                value.Value = defaultValue
            End If
        End Sub

        ''' <summary>Получение значения аттрибута, типа вещественный</summary>
        <System.Runtime.CompilerServices.Extension>
        Public Function GetDouble(element As XElement, attributeName As String, Optional defaultValue As Double = 0.0) As Double
            If element.Attribute(attributeName) IsNot Nothing Then
                Dim sValue As String = element.Attribute(attributeName).Value
                If sValue.StartsWith("!") Then
                    Dim settingKey As String = sValue.Substring(1, sValue.Length - 1)
                    Return ToDouble(CommonRes.SettingStr(settingKey, ""), defaultValue)

                ElseIf sValue.StartsWith("=") Then
                    Return GetValue(Of Double)(sValue.Substring(1))
                Else
                    Return ToDouble(sValue, defaultValue)
                End If
            Else
                Return defaultValue
            End If
        End Function

        ''' <summary>Получение значения аттрибута, типа дата</summary>
        <System.Runtime.CompilerServices.Extension>
        Public Function GetDate(element As XElement, attributeName As String) As Date
            If element.Attribute(attributeName) IsNot Nothing Then
                Dim sValue As String = element.Attribute(attributeName).Value
                If sValue.StartsWith("!") Then
                    Dim settingKey As String = sValue.Substring(1, sValue.Length - 1)
                    Return CommonRes.SettingDate(settingKey)
                ElseIf sValue.StartsWith("=") Then
                    Return GetValue(Of Date)(sValue.Substring(1))
                Else
                    Return CommonRes.GetDate(sValue)
                End If
            Else
                ' Nothing here is the default Date value, so a missing attribute cannot be told
                ' apart from a stored minimum date.
                Return Nothing
            End If
        End Function

        ''' <summary>Получение значения аттрибута, типа целый</summary>
        <System.Runtime.CompilerServices.Extension>
        Public Function GetInt(element As XElement, attributeName As String, Optional defaultValue As Integer = 0) As Integer
            ' defaultValue applies only to a missing attribute and to the setting lookup; a
            ' literal that fails to parse is left to CommonRes.GetInt.
            If element.Attribute(attributeName) IsNot Nothing Then
                Dim sValue As String = element.Attribute(attributeName).Value
                If sValue.StartsWith("!") Then
                    Dim settingKey As String = sValue.Substring(1, sValue.Length - 1)
                    Return CommonRes.SettingInt(settingKey, defaultValue)
                ElseIf sValue.StartsWith("=") Then
                    Return GetValue(Of Integer)(sValue.Substring(1))
                Else
                    Return CommonRes.GetInt(sValue)
                End If
            Else
                Return defaultValue
            End If
        End Function

        ''' <summary>Преобразование строки в вещественное число</summary>
        Public Function ToDouble(value As String, Optional defaultValue As Double = 0.0) As Double
            Dim dblValue As Double = defaultValue
            If Not String.IsNullOrEmpty(value) Then
                ' Commas become dots and spaces are dropped, so "1 234,5" parses as 1234.5. In
                ' contrast, "1,234.5" becomes "1.234.5" and yields defaultValue.
                value = value.Replace(",", ".").Replace(" ", "")
                ' A sign and an exponent are accepted, as in "-2" or "1E-06"; text that does not
                ' parse gives the default.
                If Not Double.TryParse(value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, dblValue) Then dblValue = defaultValue
            End If
            Return dblValue
        End Function

        ''' <summary>Получение значения аттрибута, типа логический</summary>
        <System.Runtime.CompilerServices.Extension>
        Public Function GetBool(element As XElement, attributeName As String, Optional defaultValue As Boolean = False) As Boolean
            If element.Attribute(attributeName) IsNot Nothing Then
                Dim sValue As String = element.Attribute(attributeName).Value
                If sValue.StartsWith("!") Then
                    Dim settingKey As String = sValue.Substring(1, sValue.Length - 1)
                    Return CommonRes.SettingBool(settingKey, defaultValue)
                ElseIf sValue.StartsWith("=") Then
                    Return GetValue(Of Boolean)(sValue.Substring(1))
                Else
                    ' A literal goes to CommonRes.GetBool, which does not receive defaultValue.
                    Return CommonRes.GetBool(sValue)
                End If
            Else
                Return defaultValue
            End If
        End Function

        ''' <summary>
        ''' Shared by SetBool, SetInt, SetDouble and SetDate. Unlike SetString, a missing attribute
        ''' leaves value exactly as it was, and a present one always replaces it with a new
        ''' XmlAttributeValue of the matching type. A literal assigns Value only, not Formula.
        ''' </summary>
        <System.Runtime.CompilerServices.Extension>
        Public Sub SetBool(element As XElement, attributeName As String, ByRef value As Object, Optional defaultValue As Boolean = False)
            If element.Attribute(attributeName) IsNot Nothing Then
                value = New XmlAttributeValue(Of Boolean)
                Dim sValue As String = element.Attribute(attributeName).Value
                If sValue.StartsWith("!") Then
                    value.Formula = sValue
                    value.Value = CommonRes.SettingBool(sValue.Substring(1), defaultValue)
                ElseIf sValue.StartsWith("=") Then
                    value.Formula = sValue
                    value.Value = GetValue(Of Boolean)(sValue.Substring(1))
                Else
                    value.Value = CommonRes.GetBool(sValue)
                End If
            End If
        End Sub

        <System.Runtime.CompilerServices.Extension>
        Public Sub SetInt(element As XElement, attributeName As String, ByRef value As Object, Optional defaultValue As Integer = 0)
            If element.Attribute(attributeName) IsNot Nothing Then
                value = New XmlAttributeValue(Of Integer)
                Dim sValue As String = element.Attribute(attributeName).Value
                If sValue.StartsWith("!") Then
                    value.Formula = sValue
                    value.Value = CommonRes.SettingInt(sValue.Substring(1), defaultValue)
                ElseIf sValue.StartsWith("=") Then
                    value.Formula = sValue
                    value.Value = GetValue(Of Integer)(sValue.Substring(1))
                Else
                    value.Value = CommonRes.GetInt(sValue)
                End If
            End If
        End Sub

        <System.Runtime.CompilerServices.Extension>
        Public Sub SetDouble(element As XElement, attributeName As String, ByRef value As Object, Optional defaultValue As Double = 0.0)
            If element.Attribute(attributeName) IsNot Nothing Then
                value = New XmlAttributeValue(Of Double)
                Dim sValue As String = element.Attribute(attributeName).Value
                If sValue.StartsWith("!") Then
                    value.Formula = sValue
                    value.Value = ToDouble(CommonRes.SettingStr(sValue.Substring(1), ""), defaultValue)
                ElseIf sValue.StartsWith("=") Then
                    value.Formula = sValue
                    value.Value = GetValue(Of Double)(sValue.Substring(1))
                Else
                    value.Value = CommonRes.GetDbl(sValue)
                End If
            End If
        End Sub

        <System.Runtime.CompilerServices.Extension>
        Public Sub SetDate(element As XElement, attributeName As String, ByRef value As Object)
            ' Takes no default: a setting is read through SettingDate with the key alone.
            If element.Attribute(attributeName) IsNot Nothing Then
                value = New XmlAttributeValue(Of Date)
                Dim sValue As String = element.Attribute(attributeName).Value
                If sValue.StartsWith("!") Then
                    value.Formula = sValue
                    value.Value = CommonRes.SettingDate(sValue.Substring(1))
                ElseIf sValue.StartsWith("=") Then
                    value.Formula = sValue
                    value.Value = GetValue(Of Date)(sValue.Substring(1))
                Else
                    value.Value = CommonRes.GetDate(sValue)
                End If
            End If
        End Sub


        ''' <summary>
        ''' Nothing, an empty String, an Integer 0 and a Double within ±0.00001 are skipped;
        ''' 0.000001 is dropped while 0.5 is written. Any other type, such as Boolean False or a
        ''' Long 0, is always written. Adding a name the element already has throws.
        ''' </summary>
        <System.Runtime.CompilerServices.Extension>
        Public Sub AddAttribute(element As XElement, attributeName As String, value As Object)
            If value Is Nothing Then
                'Do nothing
            ElseIf TypeOf value Is String AndAlso CStr(value) <> "" Then
                element.Add(New XAttribute(attributeName, value))
            ElseIf TypeOf value Is Double AndAlso (CDbl(value) > 0.00001 OrElse CDbl(value) < -0.00001) Then
                element.Add(New XAttribute(attributeName, value))
            ElseIf TypeOf value Is Integer AndAlso CInt(value) <> 0 Then
                element.Add(New XAttribute(attributeName, value))
            ElseIf TypeOf value IsNot String AndAlso TypeOf value IsNot Double AndAlso TypeOf value IsNot Integer Then
                element.Add(New XAttribute(attributeName, value))
            End If
        End Sub

        ''' <summary>
        ''' Resolves an '=' formula. "Lib.Ns.Calc.Total" loads Lib.dll from the entry assembly's
        ''' folder, finds type Lib.Ns.Calc and calls its public parameterless Total with no target,
        ''' so that method must be Shared. A name without a dot, such as "Total", uses
        ''' Report.Formulas in the entry assembly. A missing assembly, type or method throws an
        ''' Exception naming it.
        ''' </summary>
        Private Function GetValue(Of T)(action As String) As T
            Dim val As T
            Dim typeName As String = Nothing
            Dim assemblyName As String = Nothing
            Dim masterType As Type = Nothing
            Dim method As Reflection.MethodInfo = Nothing
            Dim asm As Reflection.Assembly = Nothing
            Dim appAsm As Reflection.Assembly = Nothing
            Dim currentPath As String = Nothing

            appAsm = Reflection.Assembly.GetEntryAssembly()
            currentPath = IO.Path.GetDirectoryName(appAsm.Location)
            If action.Contains(".") Then
                Dim lastDotIndex As Integer = action.LastIndexOf(".")
                Dim firstDotIndex As Integer = action.IndexOf(".")
                ' The assembly name is the text before the first dot, so a type's full name must
                ' begin with its assembly's file name.
                assemblyName = action.Substring(0, firstDotIndex)
                typeName = action.Substring(0, lastDotIndex)
                action = action.Substring(lastDotIndex + 1, action.Length - lastDotIndex - 1)
                If IO.File.Exists(IO.Path.Combine(currentPath, assemblyName & ".dll")) Then
                    asm = Reflection.Assembly.LoadFile(IO.Path.Combine(currentPath, assemblyName & ".dll"))
                ElseIf IO.File.Exists(IO.Path.Combine(currentPath, assemblyName & ".dll")) Then
                    asm = Reflection.Assembly.LoadFile(IO.Path.Combine(currentPath, assemblyName & ".dll"))
                Else
                    Throw New Exception(String.Format("Attribute Value: Assembly '{0}' not found!", assemblyName))
                End If
            Else
                typeName = "Report.Formulas"
                asm = appAsm
            End If
            masterType = asm.GetType(typeName)
            If masterType IsNot Nothing Then
                ' GetMethods lists only public members. The first name match with no parameters is
                ' used, and under Option Compare Text the match ignores case.
                For Each m As Reflection.MethodInfo In masterType.GetMethods
                    If m.Name = action AndAlso m.GetParameters.Length = 0 Then
                        method = m
                        Exit For
                    End If
                Next
                If method IsNot Nothing Then
                    ' Invoke returns Object, and the late-bound assignment converts it to T; a
                    ' result that cannot convert throws InvalidCastException.
                    val = method.Invoke(Nothing, Nothing)
                Else
                    Throw New Exception(String.Format("Attribute Value: Method '{0}' not found in type '{1}'!", action, typeName))
                End If
            Else
                Throw New Exception(String.Format("Attribute Value: Method type '{0}' not found!", typeName))

            End If
            Return val
        End Function
    End Module
End Namespace
