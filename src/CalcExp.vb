' Evaluates text expressions made of arithmetic, comparisons, logic, string functions and
' caller-supplied variables. Pre_Processing swaps quoted literals for placeholder names kept in
' m_str_variables, strips whitespace and rewrites two-character comparisons as single characters.
' calc_scan then turns the text into a queue of mcSymbol tokens in m_symbols, using the state
' table and character classes that init builds. evaluate copies that queue and walks it by
' recursive descent from level0 down to level6, calling calc_op for operators, calc_function for
' calls and identifier for names. Functions listed in ExternalFunctions and names that cannot be
' resolved go to the CalcExternalFunction event. Option Compare Text makes the string comparisons
' and string Select Case matches below ignore case.
Option Compare Text

Public Class CalcExp
	'Private data
	Protected Enum TOKENCLASS As Integer
		''' <summary>
		''' Set by calc_scan: KEYWORD marks names that is_function accepts, IDENTIFIER marks all
		''' other names, and level6 dispatches on this value.
		''' </summary>
		KEYWORD = 1
		IDENTIFIER = 2
		NUMBER = 3
		[OPERATOR] = 4
		PUNCTUATION = 5
	End Enum

	''' <summary>
	''' Each level maps to a parser method: LEVEL1 binary +, - and |; LEVEL2 *, /, \, % and &amp;;
	''' LEVEL3 ^ and the comparisons; LEVEL4 unary +, - and ~; LEVEL5 postfix !. NONE in a search
	''' probe matches an entry at any level.
	''' </summary>
	Protected Enum PRECEDENCE As Integer
		NONE = -1
		LEVEL0 = 1
		LEVEL1 = 2
		LEVEL2 = 3
		LEVEL3 = 4
		LEVEL4 = 5
		LEVEL5 = 6
	End Enum

	'Helper class
	Protected Class mcSymbol
		'Implement IComparer
		Implements System.Collections.IComparer

		Delegate Function compare_function(ByVal x As Object, ByVal y As Object) As Integer

		''' <summary>
		''' Orders by Token first and then by PrecedenceLevel, so the two "-" entries and the two
		''' "+" entries sit side by side and a search can pick either one; a NONE level on either
		''' side counts as a match at any level.
		''' </summary>
		Public Overridable Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
			Dim l As CalcExp.mcSymbol = CType(x, CalcExp.mcSymbol)
			Dim r As CalcExp.mcSymbol = CType(y, CalcExp.mcSymbol)

			If l.Token > r.Token Then
				Return 1
			ElseIf l.Token < r.Token Then
				Return -1

			ElseIf l.PrecedenceLevel = PRECEDENCE.NONE Or r.PrecedenceLevel = PRECEDENCE.NONE Then
				'At least one of the objects has only defined the token.
				' Defaulting to equality.
				Return 0

			ElseIf l.PrecedenceLevel > r.PrecedenceLevel Then
				Return 1
			ElseIf l.PrecedenceLevel < r.PrecedenceLevel Then
				Return -1

			Else
				'Defaulting to equality.
				Return 0
			End If
		End Function

		'Class data
		Public Token As String
		Public Cls As TOKENCLASS
		''' <summary>
		''' Scanned tokens keep NONE; a level comes only from the m_operators entry that is_operator
		''' hands back.
		''' </summary>
		Public PrecedenceLevel As PRECEDENCE = PRECEDENCE.NONE
		Public tag As String
	End Class

	Public Delegate Sub CalcExternalFunctionDlg(ByVal e As CalcExternalFunctionEventArgs)

	''' <summary>
	''' Raised by calc_function for names in ExternalFunctions, and by identifier for unresolved
	''' names with an empty argument list; the handler's Result becomes the value.
	''' </summary>
	Public Event CalcExternalFunction As CalcExternalFunctionDlg

	Public Sub New()
		init()
	End Sub

	''' <summary>
	''' Scans without evaluating, filling m_symbols and m_str_variables for later re_evaluate or
	''' GetKeywords calls.
	''' </summary>
	Public Sub DoTokens(expression As String)
		' Предварительная обработка
		expression = Pre_Processing(expression)

		calc_scan(expression, m_symbols)
	End Sub

	' Получение ключевых слов
	Public Function GetKeywords() As List(Of String)
		' Reads m_symbols from the last DoTokens or evaluate, so one of them must run first; a
		' function used twice is listed twice, in expression order.
		Dim result As New List(Of String)()

		For Each s In m_symbols
			If s.Cls = TOKENCLASS.KEYWORD Then
				result.Add(s.Token)
			End If
		Next

		Return result
	End Function

	' Проверка парности скобок
	Public Function CheckBrackets(expression As String) As Boolean
		' Предварительная обработка
		Dim bracketsCount As Integer = 0
		' Literals are replaced before counting, so brackets inside quoted strings are ignored;
		' this also rebuilds m_str_variables and discards the literals stored by an earlier scan.
		expression = Pre_Processing(expression)

		For Each c As Char In expression
			If CStr(c) = "(" Then
				bracketsCount += 1
			End If
			If CStr(c) = ")" Then
				bracketsCount -= 1
			End If
		Next
		' Only the final balance is tested: "(a))(" goes 1, 0, -1, 0 and returns True.
		Return (bracketsCount = 0)
	End Function

	' Вычисление выражения
	Public Function evaluate(expression As String) As Object
		' Предварительная обработка
		expression = Pre_Processing(expression)
		' сканирование и заполнение символов
		calc_scan(expression, m_symbols)
		' проход сканирования и вычисление выражения
		Dim tokens As New Queue(Of mcSymbol)(m_symbols)  'Copy of m_symbols

		' The level methods dequeue as they parse, so they work on a copy and m_symbols stays
		' whole for re_evaluate.
		Return level0(tokens)
	End Function

	' Вычисление или пересчет сохраненных символов
	Public Function re_evaluate() As Object
		' Replays the last scanned tokens; names are resolved during evaluation, so changing
		' Variables between calls changes the result without rescanning.
		Dim tokens As Queue(Of mcSymbol) = New Queue(Of mcSymbol)(m_symbols)  'Copy of m_symbols

		Return level0(tokens)
	End Function

	' Добавление значения по имени
	Public Sub AddVariable(name As String, value As Object)
		' Hashtable.Add throws on a duplicate key, and because m_ext_variables ignores case,
		' "Rate" and "rate" collide.
		Variables.Add(EscapeVariableName(name), value)
	End Sub

	' Экранирование имен переменных (предсказуемый преобразователь)
	Public Shared Function EscapeVariableName(variableName As String) As String
		' A scanned name can never contain "-" because it is an operator character, so "my-var" is
		' stored and written in expressions as "my_var"; identifier applies the same mapping when
		' it looks a name up.
		variableName = variableName.Replace("-", "_")

		Return variableName
	End Function

	' Convert to double - helper
	Protected Function CDbl_(exp As Object) As Double
		Try
			If exp Is Nothing OrElse exp Is DBNull.Value Then
				Return 0
			ElseIf TypeOf exp Is String AndAlso CStr(exp) <> Nothing Then
				Return ParseDouble(CStr(exp))
			ElseIf TypeOf exp Is String AndAlso CStr(exp) = Nothing Then
				Return 0
			Else
				Return System.Convert.ToDouble(exp)
			End If
		Catch ex As Exception
			Return 0
		End Try
	End Function

	Private Function ParseDouble(ByVal value As String, Optional defaultValue As Double = 0) As Double
		Dim parsedValue As Double = defaultValue

		' Заменяем "," на "." (региональные настройки)
		' удаляем пробелы (допустим пробел в числах 1 000 000)
		If Not String.IsNullOrEmpty(value) Then
			' With the comma turned into a point and the spaces dropped, "1 000,5" parses as
			' 1000.5.
			value = value.Replace(",", ".").Replace(" ", "")
			' AllowDecimalPoint permits no sign, exponent or thousands separator, so strings such
			' as "-3" or "1e5" fail and TryParse leaves parsedValue at 0.
			Double.TryParse(value, System.Globalization.NumberStyles.AllowDecimalPoint, System.Globalization.CultureInfo.InvariantCulture, parsedValue)
		End If

		Return parsedValue
	End Function

	' Convert to string - helper
	Protected Function CStr_(exp As Object) As String
		Try
			If exp Is Nothing OrElse exp Is DBNull.Value Then
				Return ""
			Else
				' formatProvider fixes "." as the decimal separator, so 1.5 becomes "1.5" under
				' any current culture.
				Return System.Convert.ToString(exp, formatProvider)
			End If
		Catch ex As Exception
			Return ""
		End Try
	End Function

	' инициализация операторов
	Private Sub init_operators()
		'Create sorted list of operators
		m_operators = New ArrayList()
		' Every operator is a single character because calc_scan emits one-character operator
		' tokens; ">=", "<=" and "<>" arrive as "}", "{" and "#" from Pre_Processing.
		Dim op As New mcSymbol
		op.Token = "-"
		op.Cls = TOKENCLASS.OPERATOR
		op.PrecedenceLevel = PRECEDENCE.LEVEL1
		m_operators.Add(op)

		op = New mcSymbol
		op.Token = "+"
		op.Cls = TOKENCLASS.OPERATOR
		op.PrecedenceLevel = PRECEDENCE.LEVEL1
		m_operators.Add(op)

		op = New mcSymbol
		op.Token = "*"
		op.Cls = TOKENCLASS.OPERATOR
		op.PrecedenceLevel = PRECEDENCE.LEVEL2
		m_operators.Add(op)

		op = New mcSymbol
		op.Token = "/"
		op.Cls = TOKENCLASS.OPERATOR
		op.PrecedenceLevel = PRECEDENCE.LEVEL2
		m_operators.Add(op)

		op = New mcSymbol
		op.Token = "\"
		op.Cls = TOKENCLASS.OPERATOR
		op.PrecedenceLevel = PRECEDENCE.LEVEL2
		m_operators.Add(op)

		op = New mcSymbol
		op.Token = "%"
		op.Cls = TOKENCLASS.OPERATOR
		op.PrecedenceLevel = PRECEDENCE.LEVEL2
		m_operators.Add(op)

		op = New mcSymbol
		op.Token = "^"
		op.Cls = TOKENCLASS.OPERATOR
		op.PrecedenceLevel = PRECEDENCE.LEVEL3
		m_operators.Add(op)

		op = New mcSymbol
		op.Token = "!"
		op.Cls = TOKENCLASS.OPERATOR
		op.PrecedenceLevel = PRECEDENCE.LEVEL5
		m_operators.Add(op)

		op = New mcSymbol
		' This second "-" entry is the unary form; level4_prime looks it up at LEVEL4, and calc_op
		' tells the two forms apart by PrecedenceLevel.
		op.Token = "-"
		op.Cls = TOKENCLASS.OPERATOR
		op.PrecedenceLevel = PRECEDENCE.LEVEL4
		m_operators.Add(op)

		op = New mcSymbol
		op.Token = "+"
		op.Cls = TOKENCLASS.OPERATOR
		op.PrecedenceLevel = PRECEDENCE.LEVEL4
		m_operators.Add(op)

		op = New mcSymbol
		op.Token = "("
		op.Cls = TOKENCLASS.OPERATOR
		op.PrecedenceLevel = PRECEDENCE.LEVEL5
		m_operators.Add(op)

		op = New mcSymbol
		op.Token = ")"
		op.Cls = TOKENCLASS.OPERATOR
		op.PrecedenceLevel = PRECEDENCE.LEVEL0
		m_operators.Add(op)

		op = New mcSymbol
		op.Token = "&"
		op.Cls = TOKENCLASS.OPERATOR
		op.PrecedenceLevel = PRECEDENCE.LEVEL2
		m_operators.Add(op)

		op = New mcSymbol
		op.Token = "|"
		op.Cls = TOKENCLASS.OPERATOR
		op.PrecedenceLevel = PRECEDENCE.LEVEL1
		m_operators.Add(op)

		op = New mcSymbol
		op.Token = "~"
		op.Cls = TOKENCLASS.OPERATOR
		op.PrecedenceLevel = PRECEDENCE.LEVEL4
		m_operators.Add(op)

		op = New mcSymbol
		op.Token = "="
		op.Cls = TOKENCLASS.OPERATOR
		op.PrecedenceLevel = PRECEDENCE.LEVEL3
		m_operators.Add(op)

		op = New mcSymbol
		op.Token = ">"
		op.Cls = TOKENCLASS.OPERATOR
		op.PrecedenceLevel = PRECEDENCE.LEVEL3
		m_operators.Add(op)

		op = New mcSymbol
		op.Token = "<"
		op.Cls = TOKENCLASS.OPERATOR
		op.PrecedenceLevel = PRECEDENCE.LEVEL3
		m_operators.Add(op)

		op = New mcSymbol
		op.Token = "{"
		op.Cls = TOKENCLASS.OPERATOR
		op.PrecedenceLevel = PRECEDENCE.LEVEL3
		m_operators.Add(op)

		op = New mcSymbol
		op.Token = "}"
		op.Cls = TOKENCLASS.OPERATOR
		op.PrecedenceLevel = PRECEDENCE.LEVEL3
		m_operators.Add(op)

		op = New mcSymbol
		op.Token = "#"
		op.Cls = TOKENCLASS.OPERATOR
		op.PrecedenceLevel = PRECEDENCE.LEVEL3
		m_operators.Add(op)

		' Any mcSymbol instance can act as the comparer because Compare reads only its arguments;
		' this sort order is what the BinarySearch in is_operator relies on.
		m_operators.Sort(op)
	End Sub

	' Предобработка выражения
	Private Function Pre_Processing(expression As String) As String
		' Возвращаемое значение
		Dim sb As New Text.StringBuilder(expression)

		' Сбор строк
		CollectStrings(sb)

		' Whitespace is removed only after CollectStrings, so spaces inside quoted literals
		' survive, while "1 000" outside quotes becomes the single number 1000.
		sb.Replace(" ", "")
		sb.Replace(vbCrLf, "")
		sb.Replace(vbCr, "")
		sb.Replace(vbLf, "")
		sb.Replace(vbTab, "")

		' Both orders are accepted, so ">=" and "=>" both become "}", the single character that
		' calc_op handles.
		sb.Replace(">=", "}")
		sb.Replace("=>", "}")

		sb.Replace("<=", "{")
		sb.Replace("=<", "{")

		sb.Replace("<>", "#")

		Return sb.ToString()

	End Function

	' Найдем все строки, заключенные в двойные кавычки
	Private Sub CollectStrings(ByRef sb As Text.StringBuilder)
		' Each call restarts placeholder numbering and drops the literals of the previous
		' expression.
		m_str_variables.Clear()

		Dim isQuote As Boolean
		Dim inString As Boolean
		Dim i, literalStart, literalLength, index As Integer
		Dim value, varName As String

		While i < sb.Length
			isQuote = (sb.Chars(i) = """"c)

			If isQuote AndAlso inString Then        ' закрывающая двойная кавычка
				' Escaping ("")
				If i + 1 < sb.Length AndAlso sb.Chars(i + 1) = """"c Then 'Skip doubles
					' A doubled quote inside a literal is an escaped quote: both characters are
					' skipped and the literal stays open.
					i += 1
				Else
					index += 1
					' длина строки вместе с кавычками
					literalLength = (i - literalStart) + 1
					' Placeholders are "_1", "_2" and so on; "_" is in ALPHA, so the scanner reads
					' each one as a name, and identifier finds it here before it checks user
					' variables.
					varName = String.Format("_{0}", index)
					' Strips the outer quotes and collapses doubled ones: the literal "ab""c" is
					' stored as ab"c.
					value = sb.ToString(literalStart + 1, literalLength - 2).Replace("""""", """")

					' The literal is replaced in place by the shorter placeholder, so i is moved
					' to the placeholder's last character before the loop's increment.
					sb.Remove(literalStart, literalLength)
					sb.Insert(literalStart, varName)

					' сохраняем строку 
					m_str_variables.Add(varName, value)
					' пропускаем 
					i = (literalStart + varName.Length) - 1
					inString = False
				End If
			ElseIf isQuote Then
				' начало строки
				inString = True
				' If no closing quote follows, the rest of the text is left as it is.
				literalStart = i
			End If

			i += 1
		End While
	End Sub

	' Calculate operator.
	' Override this function if you need to process variables in your own way
	Protected Overridable Function calc_op(op As mcSymbol, operand1 As Object, Optional operand2 As Object = Nothing) As Object
		' Receives the matched m_operators entry rather than the scanned token, so PrecedenceLevel
		' separates binary from unary; logic and comparison results are 1 or 0 doubles, and logic
		' operands count as true when nonzero.
		Select Case op.Token
			Case "&"        ' AND
				Return System.Convert.ToDouble(CType(operand1, Boolean) And CType(operand2, Boolean))
			Case "|"        ' OR
				Return System.Convert.ToDouble(CType(operand1, Boolean) Or CType(operand2, Boolean))
			Case "~"        ' NOT
				Return System.Convert.ToDouble(Not CType(operand1, Boolean))
			Case "="        ' IS EQUAL TO
				Return System.Convert.ToDouble(AreEqual(operand1, operand2))
			Case ">"        ' GREATER THAN
				Return System.Convert.ToDouble((CDbl_(operand1) > CDbl_(operand2)))
			Case "<"        ' LESS THAN
				Return System.Convert.ToDouble((CDbl_(operand1) < CDbl_(operand2)))
			Case "}"        ' GREATER THAN OR EQUAL TO 
				Return System.Convert.ToDouble((CDbl_(operand1) >= CDbl_(operand2)))
			Case "{"        ' LESS THAN OR EQUAL TO
				Return System.Convert.ToDouble((CDbl_(operand1) <= CDbl_(operand2)))
			Case "#"        ' NOT EQUAL TO
				' Compares the CStr_ text forms, which ignores case under Option Compare Text, so
				' "ABC" # "abc" gives 0.
				Return System.Convert.ToDouble(CStr_(operand1) <> CStr_(operand2))
			Case "^"        ' POWER
				Return (Math.Pow(CDbl_(operand1), CDbl_(operand2)))
			Case "+"
				Select Case op.PrecedenceLevel
					Case PRECEDENCE.LEVEL1
						Return CDbl_(operand2) + CDbl_(operand1)
					Case PRECEDENCE.LEVEL4 'Unary operator + ==> no-op
						Return CDbl_(operand1)
				End Select
			Case "-"
				Select Case op.PrecedenceLevel
					Case PRECEDENCE.LEVEL1
						Return CDbl_(operand1) - CDbl_(operand2)
					Case PRECEDENCE.LEVEL4 'Unary operator -
						Return (-1) * CDbl_(operand1)
				End Select
			Case "*"        ' MULTIPLY
				Return CDbl_(operand2) * CDbl_(operand1)
			Case "/"        ' DIVIDE
				Return CDbl_(operand1) / CDbl_(operand2)
			Case "\"        ' INTEGER DIVIDE
				' Both sides are first rounded to Long with CLng's half-to-even rule: 7.6\2
				' becomes 8\2 = 4, and a divisor that rounds to 0 throws.
				Return CLng(CDbl_(operand1)) \ CLng(CDbl_(operand2))
			Case "%"        ' MODULO
				' Mod on doubles keeps fractions: 7.5 % 2 gives 1.5.
				Return CDbl_(operand1) Mod CDbl_(operand2)

			Case "!"        'FACTORIAL
				Dim x As Integer
				Dim res As Integer = 1
				' n is rounded to Integer; values of 1 or below give 1, 4 gives 24, and from 13
				' upward the Integer product overflows and throws.
				Dim n As Integer = CInt(CDbl_(operand1))
				If n > 1 Then
					For x = n To 1 Step -1
						res = res * x
					Next
				End If
				Return res
			Case Else
				Return 0
		End Select

		' Reached only by a "+" or "-" entry whose level is neither LEVEL1 nor LEVEL4.
		Return 0
	End Function

	' Осуществляется вызов внешних функций
	' If the function cannot be interpreted, then an external function call will be performed
	' If you want to add custom functions - perform override this function or event
	Protected Overridable Function calc_function(func As String, args As ArrayList) As Object
		' External names are checked first, so listing a built-in name such as "sin" in
		' ExternalFunctions sends it to the event; arguments arrive already evaluated, left to
		' right.
		If m_ext_funcs IsNot Nothing AndAlso Array.BinarySearch(m_ext_funcs, func) > -1 Then
			' Call the DLL's external functions
			Dim e As New CalcExternalFunctionEventArgs(func, args)
			RaiseEvent CalcExternalFunction(e)
			Return e.Result
		Else
			Select Case func
				Case "cos"
					Return Math.Cos(CDbl_(args(0)))
				Case "sin"
					Return Math.Sin(CDbl_(args(0)))
				Case "tan"
					Return Math.Tan(CDbl_(args(0)))
				Case "floor"
					Return Math.Floor(CDbl_(args(0)))
				Case "ceiling"
					Return Math.Ceiling(CDbl_(args(0)))
				Case "max"
					Return Math.Max(CDbl_(args(0)), CDbl_(args(1)))
				Case "min"
					Return Math.Min(CDbl_(args(0)), CDbl_(args(1)))

				Case "arcsin"
					Return Math.Asin(CDbl_(args(0)))
				Case "arccos"
					Return Math.Acos(CDbl_(args(0)))
				Case "arctan"
					Return Math.Atan(CDbl_(args(0)))
				Case "sqrt"
					Return Math.Sqrt(CDbl_(args(0)))
				Case "log"
					Return Math.Log10(CDbl_(args(0)))
				Case "abs"
					Return Math.Abs(CDbl_(args(0)))
				Case "round"       ' Optional param
					Dim digits As Integer = 0
					If args.Count >= 2 Then
						digits = CInt(CDbl_(args(1)))
					End If
					' Math.Round rounds halves to even by default, so round(2.5) is 2 and
					' round(3.5) is 4.
					Return Math.Round(CDbl_(args(0)), digits)
				Case "ln"
					Return Math.Log(CDbl_(args(0)))
				Case "neg"
					Return (-1) * CDbl_(args(0))
				Case "pos"
					Return 1 * CDbl_(args(0))

					' IF FUNCTIONS

				Case "stepe"
					' stepe and step2e are stepne with the key count fixed at 1 or 2, inserted as
					' the first argument.
					args.Insert(0, 1)
					Return StepNE(args)

				Case "step2e"
					args.Insert(0, 2)
					Return StepNE(args)

				Case "stepne"
					Return StepNE(args)

				Case "steple"
					' steple takes x, then (threshold, result) pairs, then a default, so the count
					' must be even: steple(5, 3, "low", 10, "mid", "high") tests 5<=3, then 5<=10,
					' and returns "mid".
					If args.Count < 2 Or (args.Count Mod 2) = 1 Then
						Throw New Exception(ERR_MSG)
					End If

					' Stopping at Count-3 keeps i+1 below the default's index; thresholds are
					' tried in the order given and the first match wins.
					For i As Integer = 1 To args.Count - 3 Step 2
						If CDbl_(args(0)) <= CDbl_(args(i)) Then                           ' <= x i+1
							Return args(i + 1)
						End If
					Next

					Return args(args.Count - 1)

				Case "stepl"
					If args.Count < 2 Or (args.Count Mod 2) = 1 Then
						Throw New Exception(ERR_MSG)
					End If

					For i As Integer = 1 To args.Count - 3 Step 2
						' Same layout as steple but with a strict test, so an x equal to a
						' threshold moves on to the next pair.
						If CDbl_(args(0)) < CDbl_(args(i)) Then                            ' < x i+1
							Return args(i + 1)
						End If
					Next

					Return args(args.Count - 1)

				Case "iif"
					If args.Count <> 3 Then
						Throw New Exception(ERR_MSG)
					End If

					' Both branches have already been evaluated by arguments; CBool treats any
					' nonzero number as true.
					If CBool(args(0)) Then
						Return args(1)
					Else
						Return args(2)
					End If

				Case "in"
					If args.Count < 2 Then
						Return False
					End If

					' Returns Boolean values rather than 1/0 doubles; AreEqual makes in("abc", 0)
					' True, since both sides convert to 0.
					For i As Integer = 1 To args.Count - 1
						If AreEqual(args(0), args(i)) Then
							Return True
						End If
					Next

					Return False

				' strings
				Case "concat"
					Dim array As String()
					' ReDim gives Count+1 slots; the last one stays Nothing, which String.Concat
					' treats as empty.
					ReDim array(args.Count)
					For i As Integer = 0 To args.Count - 1
						array(i) = CStr_(args(i))
					Next
					Return String.Concat(array)
				Case "replace"
					Return CStr_(args(0)).Replace(CStr_(args(1)), CStr_(args(2)))
				Case "len"
					Return CStr_(args(0)).Length
				Case "mid"
					If args.Count = 2 Then
						' The start index is zero-based, unlike VB Mid: mid("abcdef", 2) returns
						' "cdef"; the double arguments are rounded by CInt.
						Return CStr_(args(0)).Substring(CInt(args(1)))
					ElseIf args.Count = 3 Then
						Return CStr_(args(0)).Substring(CInt(args(1)), CInt(args(2)))
					Else
						Return ""
					End If
				Case "left"
					Return Left(CStr_(args(0)), CInt(args(1)))
				Case "right"
					Return Right(CStr_(args(0)), CInt(args(1)))
				Case "strdup"
					' StrDup repeats only the first character of args(1), args(0) times.
					Return StrDup(CInt(args(0)), CStr_(args(1)))
				Case "padleft"
					' The pad character is the first character of the text of args(2).
					Return CStr_(args(0)).PadLeft(CInt(args(1)), CChar(args(2).ToString()))
				Case "padright"
					Return CStr_(args(0)).PadRight(CInt(args(1)), CChar(args(2).ToString()))
				Case "indexof"
					Return CStr_(args(0)).IndexOf(CStr_(args(1)))
				Case "contains"
					' 1: Строка для поиска
					Return System.Convert.ToDouble(CStr_(args(0)).Contains(CStr_(args(1))))
				Case "starts"
					' 1: Строка для поиска
					Return System.Convert.ToDouble(CStr_(args(0)).StartsWith(CStr_(args(1))))
				Case "ends"
					' 1: Строка для поиска
					Return System.Convert.ToDouble(CStr_(args(0)).EndsWith(CStr_(args(1))))
				Case "trim"
					Return CStr_(args(0)).Trim()
				Case "ucase"
					Return CStr_(args(0)).ToUpper()
				Case "lcase"
					Return CStr_(args(0)).ToLower()
				' The element index is one-based and the delimiter match ignores case:
				' split("a;b;c", ";", 2) returns "b", and an index past the last element throws.
				Case "split"
					' 1: Строка
					' 2: Разделитель
					' 3: Индекс возвращаемого элемента
					Return Split(CStr_(args(0)), CStr_(args(1)), -1, CompareMethod.Text)(CInt(args(2)) - 1)

				Case Else
					' Reached only for a name in m_funcs that has no case above.
					Return 0    'Unknown function
			End Select
		End If
	End Function

	' Вспомогательный метод
	Private Function StepNE(args As ArrayList) As Object
		' Layout: args(0) is the key count cnt, then cnt keys, then groups of cnt values plus one
		' result, then a default; one key and one group make 5 items, the minimum.
		If args.Count < 5 Then
			Throw New Exception(ERR_MSG)
		End If

		' количество операндов
		Dim cnt As Integer = CommonRes.GetInt(args(0))

		' The items after the count, the keys and the default must divide into whole groups of
		' cnt+1.
		If (args.Count - (2 + cnt)) Mod (cnt + 1) <> 0 Then
			Throw New Exception(ERR_MSG)
		End If

		Dim n As Integer          ' количество пар
		Dim are_equal As Boolean = True    ' равные
		Dim next_index As Integer = 0      ' смещение следующей пары (x1, x2 ... xn)

		' For stepe(x, 1, "a", 2, "b", "z") the list is [1, x, 1, "a", 2, "b", "z"]: cnt is 1 and
		' n is (7-3)\2 = 2 groups.
		n = (args.Count - (2 + cnt)) \ (cnt + 1)

		For i As Integer = 1 To n        ' номер пары
			For j As Integer = 1 To cnt    ' index in pairs
				' Index equals 1+cnt+(i-1)*(cnt+1)+(j-1), with next_index holding (i-1)*cnt; every
				' key must match for the group to win, e.g. group 1 above compares args(1) with
				' args(2).
				are_equal = are_equal And AreEqual(args(j), args(j + i + cnt + next_index - 1))
			Next

			If are_equal Then
				' The result sits right after the group's last value: for cnt 1 and group 2 the
				' index is 3*1+1+1 = 5, which is "b" in the example.
				Return args(((i + 1) * cnt) + 1 + (next_index \ cnt))
			End If

			are_equal = True
			next_index += cnt
		Next

		' alternative
		Return args(args.Count - 1)
	End Function

	' Вычислять равно или нет. Аргументы - это две переменные.
	' Override этот метод, если вы хотите иметь свой собственный механизм сопоставления переменных
	Protected Overridable Function AreEqual(ByVal operand1 As Object, operand2 As Object) As Boolean
		' Text comparison applies only when both sides are strings, and it ignores case; otherwise
		' both sides become doubles through CDbl_, so a non-numeric string equals 0.
		If TypeOf operand1 Is String AndAlso TypeOf operand2 Is String Then
			Return (CStr_(operand1) = CStr_(operand2))
		Else
			Return (CDbl_(operand1) = CDbl_(operand2))
		End If

	End Function

	' Интерпретация идентификатора.
	' Override для настраиваемой идентификации переменной
	' Сначала проверяем строки, переменные и затем функции
	Protected Overridable Function identifier(token As String) As Object
		' Lookup order is constants, then literal placeholders, then Variables, so a variable
		' named e, pi or _1 is never reached; tokens arrive lowercased, which is why
		' m_ext_variables ignores case.
		Select Case token
			Case "e"
				Return Math.E
			Case "pi"
				Return Math.PI

		End Select

		If Not (m_str_variables Is Nothing) AndAlso m_str_variables.ContainsKey(token) Then
			Return m_str_variables(token)
		ElseIf Not (m_ext_variables Is Nothing) AndAlso m_ext_variables.ContainsKey(EscapeVariableName(token)) Then
			Return m_ext_variables(EscapeVariableName(token))
		Else
			' An unresolved name goes to the event with no arguments, and whatever Result the
			' handler leaves is returned.
			Dim e As New CalcExternalFunctionEventArgs(token, New ArrayList())
			RaiseEvent CalcExternalFunction(e)
			Return e.Result
		End If
	End Function

	' Вспомогательные функции
	'
	' Проверяем, является ли маркер оператором
	Private Function is_operator(ByVal token As String, Optional ByVal level As PRECEDENCE = PRECEDENCE.NONE, Optional ByRef [operator] As CalcExp.mcSymbol = Nothing) As Boolean
		' Binary-searches m_operators with a probe that also serves as the comparer; the level
		' picks the binary "-" at LEVEL1 or the unary one at LEVEL4, and the matched entry comes
		' back through the ByRef parameter.
		Dim op As mcSymbol
		Dim index As Integer

		Try
			'Создание тестового объекта
			op = New mcSymbol()
			op.Token = token
			op.PrecedenceLevel = level
			op.tag = "test"

			index = m_operators.BinarySearch(op, op)

			If index > -1 Then
				[operator] = CType(m_operators(index), CalcExp.mcSymbol)
				Return True
			Else
				Return False
			End If

		Catch ex As Exception
			Return False
		End Try

	End Function

	' Проверка является ли токен функцией
	' - O(LogN) vs O(N) for search method
	Private Function is_function(token As String) As Boolean

		' Array.BinarySearch uses the default culture comparer, which is case-sensitive, against
		' lowercased tokens, so m_funcs and ExternalFunctions need lowercase names and a sorted
		' order.
		Try
			If m_ext_funcs IsNot Nothing AndAlso Array.BinarySearch(m_ext_funcs, token) > -1 Then
				Return True
			ElseIf Array.BinarySearch(m_funcs, token) > -1 Then
				Return True
			Else
				Return False
			End If

		Catch ex As Exception
			Return False
		End Try

	End Function

	' Основной метод синтаксического анализа
	' Просматривает строку - выход с готовой структурой.
	'
	Private Function calc_scan(line As String, ByRef symbols As Queue(Of mcSymbol)) As Boolean
		' The queue is replaced, not cleared; the space appended next ends the last name or
		' number, because otherwise "12" would stay in state 4 and never be queued.
		symbols = New Queue(Of mcSymbol)

		' завершающий пробел
		line = line & " "

		Dim offset As Integer = 0    ' смещение символа
		Dim i As Integer = 0        ' Индекс входной строки
		Dim charClass As Integer     ' Classification
		Dim state As Integer = 1     ' State number
		Dim hasAlpha As Boolean = False

		' Classes fed to the table: 1 letter or a digit inside a name, 2 digit, 3 tab, 4 space, 5
		' point, 6 any other character such as a comma, 7 bracket or operator; states 1, 2 and 4
		' are start, name and number.
		While i <= line.Length - 1
			' искать классификацию входного символа
			charClass = m_colstring.IndexOf(line(i)) + 3

			Select Case charClass
				Case 2 ' Not in the column string: letters, digits or other
					' Only A-Z and "_" count as letters, so letters of other alphabets fall into
					' class 6 and become punctuation tokens, which level6 rejects with ERR_MSG.
					If ALPHA.IndexOf(Char.ToUpper(line(i))) >= 0 Then
						'----------- Letter
						If state = 1 Then
							hasAlpha = True
						End If

						charClass = 1
					ElseIf DIGITS.IndexOf(Char.ToUpper(line(i))) >= 0 Then
						'----------- Digit (part of an identifier after a letter)
						If hasAlpha Then
							' hasAlpha is set only when a name starts from state 1, so "x2" is one
							' name, but "2x3" scans as the name "2x" and then the number 3.
							charClass = 1
						Else
							charClass = 2
						End If
					Else
						' Если иное не буква или цифра
						charClass = 6
					End If
				Case Is > 5
					'-------------------------------------- Assume all else are operators
					charClass = 7
			End Select

			' Matrix for state change
			state = m_State(state - 1, charClass - 1)
			' States 3 and 5 are reached on the character after the token, so i steps back to
			' rescan it from state 1; states 6 and 7 include the current character, which gives
			' one-character tokens.
			Select Case state
				Case 3  'End of keyword/identifier/function
					Dim symbol As New mcSymbol
					' Names are lowercased before is_function, so function and variable names
					' ignore case; numbers keep their text for ParseDouble.
					symbol.Token = line.Substring(offset, i - offset).ToLower()
					If is_function(symbol.Token) Then
						symbol.Cls = TOKENCLASS.KEYWORD
					Else
						symbol.Cls = TOKENCLASS.IDENTIFIER
					End If
					symbols.Enqueue(symbol)
					state = 1
					i = i - 1

				Case 5  'End of number
					Dim symbol As New mcSymbol
					' Several points are accepted here, so "1.2.3" becomes a number token that
					' ParseDouble reads as 0.
					symbol.Token = line.Substring(offset, i - offset)
					symbol.Cls = TOKENCLASS.NUMBER
					symbols.Enqueue(symbol)
					state = 1
					i = i - 1

				Case 6  'punctuation
					Dim symbol As New mcSymbol
					symbol.Token = line.Substring(offset, i - offset + 1)
					symbol.Cls = TOKENCLASS.PUNCTUATION
					symbols.Enqueue(symbol)
					state = 1

				Case 7  'Operator
					Dim symbol As New mcSymbol
					symbol.Token = line.Substring(offset, i - offset + 1).ToLower()
					symbol.Cls = TOKENCLASS.OPERATOR
					symbols.Enqueue(symbol)
					state = 1

			End Select

			i = i + 1

			' offset marks the start of the next token and moves only while the scanner is idle in
			' state 1.
			If state = 1 Then
				' Set new offset
				offset = i
				' Сброс флага наличия буквы
				hasAlpha = False
			End If
		End While

		Return True
	End Function

	Private Sub init()
		Dim token As mcSymbol
		' Rows are states 1 to 7 and columns are classes 1 to 7; rows 3, 5, 6 and 7 all lead back
		' to 1, because their tokens are emitted as soon as those states are reached.
		Dim State As Integer(,) = {{2, 4, 1, 1, 4, 6, 7}, {2, 3, 3, 3, 3, 3, 3}, {1, 1, 1, 1, 1, 1, 1}, {2, 4, 5, 5, 4, 5, 5}, {1, 1, 1, 1, 1, 1, 1}, {1, 1, 1, 1, 1, 1, 1}, {1, 1, 1, 1, 1, 1, 1}}

		' initialize m_operators
		init_operators()
		m_State = State

		' Классы символов: табуляция, пробел, точка, скобки и операторы
		m_colstring = (vbTab & " " & ".()")
		' Tab, space and point come first, so IndexOf+3 gives classes 3, 4 and 5; brackets and
		' operators come after them and calc_scan maps them all to class 7, and an unlisted
		' character gives -1+3 = 2.
		For Each token In m_operators
			m_colstring &= token.Token
		Next

		' The BinarySearch in is_function depends on this sort.
		Array.Sort(m_funcs)

		formatProvider = New System.Globalization.NumberFormatInfo()
		formatProvider.NumberDecimalSeparator = "."
		formatProvider.PercentDecimalSeparator = "."
		formatProvider.CurrencyDecimalSeparator = "."
	End Sub

	' Рекурсивный спуск
	'
	Private Function level0(ByRef tokens As Queue(Of mcSymbol)) As Object
		' From loosest to tightest: level1, level2, level3, one prefix operator at level4, one
		' postfix "!" at level5, and operands at level6; comparisons bind tighter than arithmetic,
		' so 1+2=3 evaluates as 1+(2=3) = 1.
		Return level1(tokens)
	End Function

	' - operator +, -
	Private Function level1_prime(ByRef tokens As Queue(Of mcSymbol), result As Object) As Object
		Dim token As mcSymbol
		Dim op As mcSymbol

		' Check token
		If tokens.Count > 0 Then
			token = tokens.Peek
		Else
			Return result
		End If

		' Check a operators
		If token.Cls = TOKENCLASS.OPERATOR AndAlso is_operator(token.Token, PRECEDENCE.LEVEL1, op) Then
			'Fetch operator
			tokens.Dequeue()

			' Each _prime step folds one operator into result and then recurses, which makes the
			' operators left-associative: 8-3-2 becomes (8-3)-2 = 3.
			result = calc_op(op, result, level2(tokens))
			result = level1_prime(tokens, result)
		End If

		Return result
	End Function

	Private Function level1(ByRef tokens As Queue(Of mcSymbol)) As Object
		Return level1_prime(tokens, level2(tokens))
	End Function

	' order of operations of type * and /
	Private Function level2(ByRef tokens As Queue(Of mcSymbol)) As Object
		Return level2_prime(tokens, level3(tokens))
	End Function

	Private Function level2_prime(ByRef tokens As Queue(Of mcSymbol), result As Object) As Object
		Dim token As mcSymbol
		Dim op As mcSymbol

		If tokens.Count > 0 Then
			token = tokens.Peek
		Else
			Return result
		End If

		If token.Cls = TOKENCLASS.OPERATOR AndAlso is_operator(token.Token, PRECEDENCE.LEVEL2, op) Then
			tokens.Dequeue()
			result = calc_op(op, result, level3(tokens))
			result = level2_prime(tokens, result)
		End If

		Return result
	End Function

	' order of operations of type > < =
	Private Function level3(ByRef tokens As Queue(Of mcSymbol)) As Object
		Return level3_prime(tokens, level4(tokens))
	End Function


	Private Function level3_prime(ByRef tokens As Queue(Of mcSymbol), result As Object) As Object
		Dim token As mcSymbol
		Dim op As mcSymbol

		If tokens.Count > 0 Then
			token = tokens.Peek
		Else
			Return result
		End If

		' ^ shares this level with the comparisons and is also left-associative: 2^3^2 is (2^3)^2
		' = 64.
		If token.Cls = TOKENCLASS.OPERATOR AndAlso is_operator(token.Token, PRECEDENCE.LEVEL3, op) Then
			tokens.Dequeue()
			result = calc_op(op, result, level4(tokens))
			result = level3_prime(tokens, result)
		End If

		Return result
	End Function

	' унарные операторы (+,- )
	Private Function level4(ByRef tokens As Queue(Of mcSymbol)) As Object
		Return level4_prime(tokens)
	End Function

	Private Function level4_prime(ByRef tokens As Queue(Of mcSymbol)) As Object
		Dim token As mcSymbol
		Dim op As mcSymbol

		If tokens.Count > 0 Then
			token = tokens.Peek
		Else
			' Text that ends where an operand is expected, such as "2+", throws here.
			Throw New Exception(ERR_MSG)
		End If

		' Only one prefix operator is taken, and its operand comes from level5, so -2^2 is (-2)^2
		' = 4, while --2 raises ERR_MSG in level6.
		If token.Cls = TOKENCLASS.OPERATOR AndAlso is_operator(token.Token, PRECEDENCE.LEVEL4, op) Then
			tokens.Dequeue()
			Return calc_op(op, level5(tokens))
		Else
			Return level5(tokens)
		End If
	End Function

	' Операторы с наивысшим приоритетом - факториал
	Private Function level5(tokens As Queue(Of mcSymbol)) As Object
		Return level5_prime(tokens, level6(tokens))
	End Function

	Private Function level5_prime(tokens As Queue(Of mcSymbol), result As Object) As Object
		Dim token As mcSymbol
		Dim op As mcSymbol

		If tokens.Count > 0 Then
			token = tokens.Peek
		Else
			Return result
		End If

		' At most one postfix operator is applied: 3! gives 6.
		If token.Cls = TOKENCLASS.OPERATOR AndAlso is_operator(token.Token, PRECEDENCE.LEVEL5, op) Then
			tokens.Dequeue()
			Return calc_op(op, result)
		Else
			Return result
		End If
	End Function

	' Идентификация идентификаторов
	Private Function level6(ByRef tokens As Queue(Of mcSymbol)) As Object
		Dim token As mcSymbol

		If tokens.Count > 0 Then
			token = tokens.Peek
		Else
			Throw New Exception(ERR_MSG)
		End If


		If token.Token = "(" Then

			tokens.Dequeue()
			Dim result = Me.level0(tokens)

			' The closing token is dequeued without a count check, so an unclosed bracket ends
			' with the queue's own exception instead of ERR_MSG.
			token = tokens.Dequeue

			If token.Token <> ")" Then
				Throw New Exception(ERR_MSG)
			End If
			Return result


		Else
			Select Case token.Cls
				Case TOKENCLASS.IDENTIFIER

					tokens.Dequeue()
					Return identifier(token.Token)

				Case TOKENCLASS.KEYWORD
					'Function call
					tokens.Dequeue()
					' A function name must be followed by a bracketed list, which arguments
					' consumes up to and including ")".
					Return calc_function(token.Token, Me.arguments(tokens))

				Case TOKENCLASS.NUMBER
					tokens.Dequeue()
					Return CDbl_(token.Token)
				Case Else
					Throw New Exception(ERR_MSG)
			End Select

		End If
	End Function

	''' <summary>
	'''     Получаем аргументы. Аргументы функций будут заключены в круглые скобки и
	'''     разделены запятыми.
	''' </summary>
	Private Function arguments(tokens As Queue(Of mcSymbol)) As ArrayList
		' Each argument is a full level0 expression, which stops at a comma because commas are
		' punctuation tokens; f() gives an empty list.
		Dim token As mcSymbol
		Dim args As ArrayList = New ArrayList

		If tokens.Count > 0 Then
			token = tokens.Peek
		Else
			Throw New Exception(ERR_MSG)
		End If

		If token.Token = "(" Then
			tokens.Dequeue()

			If tokens.Peek.Token <> ")" Then
				' функция с аргументами (не 0 params)
				args.Add(level0(tokens))
			End If
			token = tokens.Dequeue

			While token.Token <> ")"
				' After the first argument, each token must be a comma that starts another
				' argument, or the closing bracket; anything else raises ERR_MSG.
				If token.Token = "," Then
					args.Add(level0(tokens))
				Else
					Throw New Exception(ERR_MSG)
				End If

				token = tokens.Dequeue
			End While

			Return args
		Else
			Throw New Exception(ERR_MSG)
		End If
	End Function

	'-------------------------------------------------------------
	' Private data ------------------------------------------
	Protected Const ALPHA As String = "_" & "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
	Protected Const DIGITS As String = "0123456789"
	Protected Const ERR_MSG As String = "CalcExp: Invalid expression."

	''' <summary>
	''' Built by init and indexed as (state-1, class-1).
	''' </summary>
	Protected m_State As Integer(,)            ' State Table
	''' <summary>
	''' A character's position in this string, plus 3, gives its scanner class.
	''' </summary>
	Protected m_colstring As String
	Protected m_operators As ArrayList         ' Sorted list of operators with specified precedence
	''' <summary>
	''' Output of the last calc_scan, read by evaluate, re_evaluate and GetKeywords.
	''' </summary>
	Protected m_symbols As Queue(Of mcSymbol)  ' Properly classified symbols

	' Встроенные функции
	Protected m_funcs As String() = {"sin", "cos", "tan", "arcsin", "arccos", "arctan", "sqrt", _
				"max", "min", _
				"floor", "ceiling", _
				"log", "ln", "round", "abs", "neg", "pos", _
				"stepe", "step2e", "stepne", "steple", "stepl", "iif", _
				"concat", "replace", "len", "mid", "trim", "ucase", "lcase", _
				"left", "right", "strdup", "padleft", "padright", "contains", _
				"starts", "ends", "indexof", "in", "split"}

	''' <summary>
	''' Kept sorted by the ExternalFunctions setter so that it can be binary-searched.
	''' </summary>
	Protected m_ext_funcs As String()
	Protected m_ext_variables As New Hashtable(StringComparer.InvariantCultureIgnoreCase)
	''' <summary>
	''' Maps placeholders "_1", "_2" and so on to the literal text of the last preprocessed
	''' expression.
	''' </summary>
	Protected m_str_variables As New Hashtable

	' Форматирование цифр. В международном формате
	Protected formatProvider As System.Globalization.NumberFormatInfo

	' ----- Свойства
	Public Property ExternalFunctions() As String()
		Get
			Return m_ext_funcs
		End Get
		Set(value As String())
			m_ext_funcs = value
			' The caller's array is sorted in place, which lets calc_function and is_function
			' binary-search it.
			Array.Sort(m_ext_funcs)
		End Set
	End Property

	''' <summary>
	''' Returns the live table, so entries added or changed here affect the next evaluate or
	''' re_evaluate; keys are expected in the escaped form that AddVariable stores.
	''' </summary>
	Public ReadOnly Property Variables() As Hashtable
		Get
			Return m_ext_variables
		End Get
	End Property

End Class
