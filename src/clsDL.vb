' Provides the shared helper library that the other partial parts build on. It covers delimited
' multivalue strings, amount and date normalisation, a recursive arithmetic evaluator,
' reflection-based property access, SQL text builders, settings storage, and page and mail
' helpers. The multivalue functions split on a delimiter that defaults to VM, and most of them go
' through StrParse, which returns a 1-based array; that is why MvFromArray starts at 1 by default.
' Amounts pass through ProperAmount into MakeMoney, MvSum, Percent and the percentage helpers,
' which in turn feed MathResult.
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Drawing
Imports System.Drawing.Color
Imports System.Globalization
Imports System.Threading

Imports MacGen.XmlSettings

Public Class clsDL : Implements INotifyPropertyChanged
    Public Shared Property UseParentPath() = True
    Public Shared Property ParentPath() As String = ""
    ''' <summary>
    ''' This field is shared by all callers, and every New clsDL replaces it with a fresh
    ''' AppSettings of the same name; SaveSetting, ReadSetting and ClearSetting use whichever object
    ''' is current.
    ''' </summary>
    Public Shared MyIni As New AppSettings("MySettings")

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public Sub New()
        MyIni = New AppSettings("MySettings")
    End Sub

#Region "===================================[ Value-Multivalue Functions ]==================================="
    ''' <summary>
    ''' Counts the items as the number of Split pieces. "a;b;c" gives 3, a string without Delim
    ''' gives 1, and a trailing delimiter adds an empty item, so "a;b;" gives 3.
    ''' </summary>
    Public Shared Function MvCount(ByVal strValues As String, ByVal Delim As String)
        MvCount = UBound(Split(strValues, Delim)) + 1
    End Function

    Public Shared Function Colors() As List(Of String)
        ' The names come from the KnownColor enum in declaration order, and the list is pre-sized
        ' to that count.
        Dim knownColorNames As String() = System.Enum.GetNames(GetType(KnownColor))
        Dim colorList As List(Of String) = New List(Of String)(knownColorNames.Length)
        colorList.AddRange(knownColorNames)
        Return colorList
    End Function


    Public Shared Function SystemDrawingColorFromHTMLColor(ByVal sHTMLColor As String) As System.Drawing.Color

        ' Accepts "#RRGGBB" hex and color names in the forms ColorTranslator.FromHtml understands.
        Return System.Drawing.ColorTranslator.FromHtml(sHTMLColor)

    End Function

    Public Shared Sub SetParameter(ByVal ID As String, ByVal Value As String)
        SaveSetting(ID, Value)
    End Sub

    Public Shared Sub SaveSetting(ByVal ID As String, ByVal Value As String)
        ' Keys are lower-cased, so "CurrentUser" and "currentuser" refer to the same entry in the
        ' KeySettings section. SetParameter is an alias for this method.
        MyIni.SetVal("KeySettings", ID.ToLower, Value)
    End Sub

    Public Shared Sub ClearSetting(ByVal ID As String)
        ' Clearing writes an empty value instead of removing the key.
        MyIni.SetVal("KeySettings", ID.ToLower, "")
    End Sub

    Public Shared Function GetParameter(ByVal ID As String) As String
        Return ReadSetting(ID)
    End Function

    Public Shared Function ReadSetting(ByVal ID As String) As String
        Try
            ' Any exception from the lookup or the conversion is caught and returned as an empty
            ' string, so a missing key looks the same as a failed read.
            Return CType(MyIni.GetVal("KeySettings", ID.ToLower), String)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Shared Function EnumToList(Of T)() As List(Of T)
        Dim enumType As Type = GetType(T)
        ' Only a type derived directly from System.Enum passes this check; any other type throws
        ' ArgumentException.
        If enumType.BaseType IsNot GetType([Enum]) Then
            Throw New ArgumentException("T must be of type System.Enum")
        End If

        Dim enumValArray As Array = [Enum].GetValues(enumType)
        Dim enumValList As New List(Of T)(enumValArray.Length)

        ' Each value is read as an Integer and parsed back by its number, so the list holds the
        ' members in the order Enum.GetValues returns them.
        For Each val As Integer In enumValArray
            enumValList.Add(DirectCast([Enum].Parse(enumType, val.ToString()), T))
        Next

        Return enumValList
    End Function
    Public Shared Function Percent(ByVal strValue As String) As Double
        ' ProperAmount first strips everything except digits, minus signs and points, so "15%"
        ' becomes "15.00" and the result is 0.15.
        Percent = Val(ProperAmount(strValue)) / 100
    End Function
    Public Shared Function DateToDDMMYYYY(ByVal strValue As String) As String
        If Len(strValue) = 0 Then Return strValue
        ' CDate parses using the current culture's field order before the value is rewritten as
        ' dd/MM/yyyy; text it cannot parse throws.
        Return String.Format("{0:dd/MM/yyyy}", CDate(strValue))
    End Function


    Public Shared Function SplitCapitalizedWords(ByVal source As String) As String
        If String.IsNullOrEmpty(source) Then
            Return String.Empty
        End If
        ' The capacity is doubled because at most one space is added per character.
        Dim newText As New System.Text.StringBuilder(source.Length * 2)
        newText.Append(source(0))
        For i As Integer = 1 To source.Length - 1
            ' Every uppercase letter after the first character gets a space before it, so
            ' "ProjectStartDate" becomes "Project Start Date" and "ABC" becomes "A B C".
            If [Char].IsUpper(source(i)) Then
                newText.Append(" "c)
            End If
            newText.Append(source(i))
        Next i
        Return newText.ToString()
    End Function


    Public Shared Function KnownColorToSystemColor(cColor As KnownColor) As System.Drawing.Color
        Return Color.FromKnownColor(cColor)
    End Function

    Public Shared Sub RegionalSettingsUpdateShortDate(Optional sFormat As String = "dd/MM/yyyy")

        Try
            ' Only the current thread's culture changes here, while the registry write changes the
            ' short date format for the whole Windows user. Both failures are ignored silently.
            Thread.CurrentThread.CurrentCulture = New CultureInfo("en-ZA", False)
            Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Control Panel\International", "sShortDate", sFormat)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Computes Value2 as a percentage of Value1. The text "Value2/Value1*100" goes to MathResult,
    ''' which splits at the rightmost of the equal-rank operators, so "50.00/200.00*100" evaluates
    ''' as (50/200)*100 = 25.
    ''' </summary>
    Public Shared Function PercentageOf(ByVal Value1 As String, ByVal Value2 As String, Optional bRound As Boolean = True) As String
        Value1 = clsDL.ProperAmount(Value1)
        Value2 = clsDL.ProperAmount(Value2)
        Dim dResult As Double = clsDL.MathResult(Value2, "/", Value1, "*", "100")
        ' Math.Round uses banker's rounding, so 12.5 gives 12 and 13.5 gives 14. A zero Value1
        ' makes the Double division produce infinity or NaN instead of throwing, and under
        ' FixCulture an infinite result prints as a space.
        If bRound Then
            dResult = Val(dResult)
            dResult = Math.Round(dResult, 0)
            Return dResult
        Else
            Return dResult
        End If
    End Function

    Public Shared Function ExpenditurePercentage(ByVal Budget As Double, ByVal Expenditure As Double, Optional bRound As Boolean = True) As Double
        ' Both values pass through ProperAmount, whose two-decimal format turns amounts below half
        ' a cent into 0. The expression is then built as in PercentageOf: Expenditure divided by
        ' Budget, times 100.
        Budget = Val(ProperAmount(Budget.ToString))
        Expenditure = ProperAmount(Expenditure.ToString)
        Dim dResult As Double = clsDL.MathResult(Expenditure.ToString, "/", Budget.ToString, "*", "100")
        If bRound Then
            dResult = Val(dResult)
            dResult = Math.Round(dResult, 0)
            Return dResult
        Else
            Return dResult
        End If
    End Function


    Public Shared Function ProgressRAG(ByVal ActualProgress As Double, ByVal PlannedProgress As Double) As String

        ' Behind plan gives red, ahead gives green and exactly on plan gives orange. Gray is
        ' reached only when all three comparisons fail, which happens when either value is NaN.
        Select Case ActualProgress
            Case Is < PlannedProgress
                Return "red"

            Case Is > PlannedProgress
                Return "green"

            Case Is = PlannedProgress
                Return "orange"
            Case Else
                Return "gray"
        End Select

    End Function
    Public Shared Function ExpenditureRAG(ByVal Budget As Double, ByVal Expenditure As Double) As String

        ' This reverses ProgressRAG: under budget gives green, over budget gives red, equal gives
        ' orange, and NaN gives gray.
        Select Case Expenditure
            Case Is < Budget
                Return "green"

            Case Is > Budget
                Return "red"

            Case Is = Budget
                Return "orange"
            Case Else
                Return "gray"
        End Select

    End Function


    ''' <summary>
    ''' The pieces are joined without separators before evaluation, so callers pass operators as
    ''' separate items; ("2", "+", "3") evaluates "2+3" to 5.
    ''' </summary>
    Public Shared Function MathResult(ParamArray Values() As String) As Double

        Dim strArgs As String = ""
        For Each strItem In Values
            strArgs = strArgs & strItem.ToString
        Next

        Return MathResult(strArgs)

    End Function


    ''' <summary>
    ''' Evaluates recursively: it splits at the top-level operator with the lowest precedence and
    ''' evaluates both sides, counting only operators outside parentheses. For "2+3*4" the "+" ranks
    ''' lower than "*", so the result is 2 + MathResult("3*4") = 14.
    ''' </summary>
    Public Shared Function MathResult(ByVal Expression As String) As Double

        Dim vars As New Hashtable()
        Dim op_str As String
        Dim str As String
        Dim paren_depth As Integer

        ' Spaces are removed first, so "2 + 3" and "2+3" evaluate the same way and slen counts
        ' characters without spaces.
        str = Expression.Replace(" ", "")
        Dim slen As Integer = Len(str)
        If (slen = 0) Then Return 0

        ' prev_is_op starts as True, so a sign at the start, or directly after an operator or "(",
        ' is not taken as a split point.
        Dim prev_is_op As Boolean = True
        Dim lowest_op_index As Integer
        Dim lowest_op As Precedence = Precedence.None

        For i As Integer = 0 To slen - 1
            op_str = str.Substring(i, 1)
            Dim is_op As Boolean = False
            If op_str = " " Then
                ' Do nothing.
            ElseIf op_str = "(" Then
                paren_depth += 1
                is_op = True
            ElseIf op_str = ")" Then
                paren_depth -= 1
                is_op = False
                If paren_depth < 0 Then Throw New _
                    FormatException("Too many close parentheses in '" &
                    Expression & "'")
            ElseIf paren_depth = 0 AndAlso
                (op_str = "^" Or op_str = "*" Or _
                op_str = "/" Or op_str = "\" Or
                op_str = "%" Or op_str = "+" Or
                op_str = "-") Then

                is_op = True

                Select Case op_str
                    Case "^"
                        ' The >= tests let a later operator of equal rank replace an earlier one,
                        ' so the split falls at the rightmost. "8-3-2" becomes (8-3)-2 = 3, and
                        ' "2^3^2" likewise becomes (2^3)^2 = 64.
                        If lowest_op >= Precedence.Power Then
                            lowest_op = Precedence.Power
                            lowest_op_index = i
                        End If
                    Case "*", "/"
                        If lowest_op >= Precedence.Times Then
                            lowest_op = Precedence.Times
                            lowest_op_index = i
                        End If
                    Case "\"
                        If lowest_op >= Precedence.IntDiv Then
                            lowest_op = Precedence.IntDiv
                            lowest_op_index = i
                        End If
                    Case "%"
                        If lowest_op >= Precedence.Modulus Then
                            lowest_op = Precedence.Modulus
                            lowest_op_index = i
                        End If
                    Case "+", "-"
                        ' A "+" or "-" directly after another operator is not a split point; for
                        ' "3*-2" the split is at "*", and "-2" is then handled as a negation.
                        If Not prev_is_op And
                            lowest_op >= Precedence.Plus Then
                            lowest_op = Precedence.Plus
                            lowest_op_index = i
                        End If
                End Select
            End If
            prev_is_op = is_op
        Next
        ' Depth is checked after the scan, because too many close parentheses already threw inside
        ' the loop.
        If paren_depth <> 0 Then Throw New _
            FormatException(
            "Missing close parenthesis in '" & Expression & "'")

        ' A value of Precedence.None means no top-level operator was found, so evaluation falls
        ' through to parentheses, signs, functions and numbers.
        If lowest_op < Precedence.None Then
            Dim op_pos As Integer
            Dim arg1 As String
            Dim arg2 As String

            op_pos = lowest_op_index
            arg1 = str.Substring(0, op_pos)
            arg2 = str.Substring(op_pos + 1)
            op_str = str.Substring(op_pos, 1)

            Select Case op_str
                Case "^"
                    Return MathResult(arg1) ^ MathResult(arg2)
                Case "*"
                    Return MathResult(arg1) * MathResult(arg2)
                Case "/"
                    Return MathResult(arg1) / MathResult(arg2)
                Case "\"
                    Return (MathResult(arg1) \ MathResult(arg2))
                Case "%"
                    Return MathResult(arg1) Mod MathResult(arg2)
                Case "+"
                    Return MathResult(arg1) + MathResult(arg2)
                Case "-"
                    Return MathResult(arg1) - MathResult(arg2)
            End Select
        End If

        ' This is reached only when no operator sits at depth 0. "(1+2)" unwraps to "1+2", while
        ' for "(1+2)*3" the "*" split runs first and this step handles the "(1+2)" half.
        If str.StartsWith("(") And str.EndsWith(")") Then
            Return MathResult(str.Substring(1, slen - 2))
        End If

        ' A leading sign here applies to the whole remaining expression, since no binary operator
        ' was found at top level; "-(2+3)" gives -5.
        If str.StartsWith("-") Then
            Return -MathResult(str.Substring(1))
        End If

        If str.StartsWith("+") Then
            Return MathResult(str.Substring(1))
        End If

        ' A function call needs a name before "(" and at least six characters in total. The name
        ' is matched case-insensitively, so "SQRT(16)" gives 4, and unknown names fall through to
        ' number parsing and throw.
        If slen > 5 And str.EndsWith(")") Then
            Dim paren_pos As Integer = str.IndexOf("(")
            If paren_pos > 0 Then
                Dim function_name As String = str.Substring(0, paren_pos)
                Dim arg1 As String = str.Substring(paren_pos + 1, slen - paren_pos - 2)
                Select Case function_name.ToLower
                    Case "sin" : Return Math.Sin(MathResult(arg1))
                    Case "cos" : Return Math.Cos(MathResult(arg1))
                    Case "tan" : Return Math.Tan(MathResult(arg1))
                    Case "sqrt" : Return Math.Sqrt(MathResult(arg1))
                    Case "factorial" : Return Factorial(MathResult(arg1))
                End Select

            End If
        End If
        Dim Value As Double

        If vars.Contains(str) Then
            Try
                Value = Double.Parse(vars(str).ToString())

            Catch ex2 As Exception
                Throw New FormatException(
                "Primative '" & str & "' has value '" &
                vars(str).ToString & "' which is not a Double.")
            End Try
        Else
            ' Double.Parse follows the current thread's culture, so the culture set by FixCulture
            ' or RegionalSettingsUpdateShortDate decides which separators are accepted. Text that
            ' still fails raises a FormatException that quotes the whole expression.
            Try
                Value = Double.Parse(str)
            Catch ex2 As Exception
                Throw New FormatException(
                "Error evaluating '" & Expression &
                "' as a constant.")
            End Try
        End If

        Return Value

    End Function

    Public Shared Function Factorial(ByVal value As Double) As Double
        ' The cast to Int64 rounds, so any value with a fractional part fails this test; for
        ' example, 4.5 throws.
        If CType(value, Int64) <> value Then
            Throw New ArgumentException(
                "Parameter to Factorial function must be an integer in " &
                "Factorial(" & Format(value) & ")")
        End If

        Dim result As Double = 1
        ' Values of 1 or less, including 0 and negative integers, return 1; 5 gives 5*4*3*2 = 120.
        While value > 1
            result = result * value
            value -= 1
        End While
        Return result
    End Function

    ''' <summary>
    ''' Lower numbers mean lower precedence. MathResult keeps the smallest value it has seen and
    ''' uses None as the starting value, which means no operator was found.
    ''' </summary>
    Private Enum Precedence
        None = 11
        Unary = 10
        Power = 9
        Times = 8
        Div = 7
        IntDiv = 6
        Modulus = 5
        Plus = 4
    End Enum

    ''' <summary>
    ''' Builds a delimited string from separate items, so (";", "a", "b") gives "a;b". Only one
    ''' trailing delimiter is removed, so an empty last item leaves the result ending in Delim.
    ''' </summary>
    Public Shared Function MvFromItems(ByVal Delim As String, ParamArray Values() As String)

        Dim strArgs As String = ""
        For Each strItem In Values
            strArgs = strArgs & strItem.ToString & Delim
        Next
        strArgs = clsDL.RemDelim(strArgs, Delim)
        Return strArgs

    End Function

    ''' <summary>
    ''' Sets a public property by name through reflection. An unknown or read-only property is
    ''' ignored without error, while a value of the wrong type makes SetValue throw.
    ''' </summary>
    Public Shared Sub PropertySet(ByVal p As Object, ByVal propName As String, ByVal value As Object)
        Dim t As Type = p.GetType()
        Dim info As System.Reflection.PropertyInfo = t.GetProperty(propName)
        If info Is Nothing Then
            Exit Sub
        End If
        If Not info.CanWrite Then
            Exit Sub
        End If
        info.SetValue(p, value, Nothing)

    End Sub

    ''' <summary>
    ''' Returns Nothing both for an unknown property and for a write-only one, so a Nothing result
    ''' does not show that the property is missing.
    ''' </summary>
    Public Shared Function PropertyGet(ByVal p As Object, ByVal propName As String) As Object
        Dim t As Type = p.GetType()
        Dim info As System.Reflection.PropertyInfo = t.GetProperty(propName)
        If info Is Nothing Then
            Return Nothing
        End If
        If info.CanRead Then
            Return info.GetValue(p, Nothing)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns the property's Type, or Nothing when no public property has that name.
    ''' </summary>
    Public Shared Function PropertyGetType(ByVal p As Object, ByVal propName As String) As Object
        Dim t As Type = p.GetType()
        Dim info As System.Reflection.PropertyInfo = t.GetProperty(propName)
        If info Is Nothing Then
            Return Nothing
        End If
        Return info.PropertyType
    End Function

    ''' <summary>
    ''' Scans all public properties instead of doing a direct lookup, so every writable property
    ''' whose name matches exactly, with case, gets the value.
    ''' </summary>
    Private Shared Sub PropertySetLooping(ByVal p As Object, ByVal propName As String, ByVal value As Object)
        Dim t As Type = p.GetType()

        For Each info As System.Reflection.PropertyInfo In t.GetProperties()
            If info.Name = propName Then
                If info.CanWrite Then
                    info.SetValue(p, value, Nothing)
                End If
            End If
        Next
    End Sub

    Public Shared Function TelephoneMask(strTelephone As String, Optional MskLen As Integer = 10) As String
        strTelephone = strTelephone.Replace(" ", "").Trim
        ' Values shorter than ten characters are left-padded with zeros to MskLen by StrFormat, so
        ' "123456789" becomes "0123456789" and is shown as "012 345 6789", in groups of three,
        ' three and the rest.
        If Len(strTelephone) < 10 Then strTelephone = StrFormat(strTelephone, "R0" & MskLen.ToString)
        Return Left(strTelephone, 3) & " " & Mid(strTelephone, 4, 3) & " " & Mid(strTelephone, 7)
    End Function
    Public Shared Function MvPrefixBy(ByVal strMV As String, ByVal Prefix As String, Optional ByVal Delim As String = ";") As String
        ' This function shall prefix all items in strMV with character Prefix
        ' e.g Assigned-To As (BP ASSIGNED.TO) = "1;2;3;4"
        ' we want to replace it with "A1;A2;A3;A4"

        Dim Counter As Integer
        Dim arrMV() As String = Split(strMV, Delim)
        Dim intMax As Integer = UBound(arrMV)

        For Counter = 0 To intMax
            arrMV(Counter) = Prefix & arrMV(Counter)
        Next

        ' Split returns a zero-based array, hence StartingAt 0. MvFromArray also trims each item,
        ' so "1;2;3" with prefix "A" gives "A1;A2;A3".
        MvPrefixBy = MvFromArray(arrMV, Delim, 0)
    End Function

    Public Shared Sub Email_Send(ByVal FromAddress As String, ByVal ToAddress As String, ByVal CCAddress As String, ByVal Subject As String, ByVal MsgBody As String, ByVal SMTP As String)
        Try
            Using mail As New Net.Mail.MailMessage(FromAddress, ToAddress, Subject, MsgBody)
                Using client As New Mail.SmtpClient(SMTP)
                    ' An empty or malformed CCAddress makes CC.Add throw. That error, and any send
                    ' failure, is caught and passed to clsFineUI.MyAlert with the exception
                    ' message, so the caller gets no error back.
                    mail.CC.Add(CCAddress)
                    client.Send(mail)
                End Using
            End Using
        Catch ex As Exception
            clsFineUI.MyAlert("Email Error", ex.Message, "")
        End Try
    End Sub

    Public Shared Function IsBlank(ByVal objControl As Object, ByVal objName As String) As Boolean
        Dim strObjectType As String
        strObjectType = TypeName(objControl)
        ' TypeName gives the runtime class name, so only objects whose class is named TextBox are
        ' checked, through late-bound .text. Every other control counts as not blank. A blank
        ' TextBox also shows the Required alert.
        Select Case strObjectType
            Case "TextBox"
                If Len(objControl.text.trim) = 0 Then
                    clsFineUI.MyAlert("Required", "The " & objName & " should be specified.", "")
                    Return True
                Else
                    Return False
                End If
            Case Else
                Return False
        End Select

    End Function

    Public Shared Function MvSum(ByVal strMV As String, Optional ByVal Delim As String = ";", Optional Moneytary As Boolean = False, Optional MakeProperAmount As Boolean = True) As String
        Dim Counter As Integer
        Dim arrMV(-1) As String
        Dim dTotal As Double
        ' Commas are removed as thousands separators before the split, so Delim cannot be ",";
        ' "1,200.50;300" sums to 1500.5.
        strMV = Replace(strMV, ",", "")
        arrMV = Split(strMV, Delim)
        Dim intMax As Integer = arrMV.Length - 1

        dTotal = 0
        For Counter = 0 To intMax
            dTotal = dTotal + ProperAmount(arrMV(Counter))
        Next

        ' Moneytary takes priority over MakeProperAmount. The total is returned as "1,500.50", as
        ' "1500.50", or as a rounded whole number when both flags are False.
        If Moneytary Then Return MakeMoney(dTotal)
        If MakeProperAmount Then Return ProperAmount(dTotal)

        Return Math.Round(dTotal, 0)

    End Function


    Public Shared Function ListSum(ByRef lstOfString As List(Of String), Optional ByVal Moneytary As Boolean = False, Optional MakeProperAmount As Boolean = True) As String


        Dim Counter, intItemCount As Integer
        Dim strData As String
        Dim fTotal As Double = 0
        Counter = 0
        intItemCount = 0
        intItemCount = lstOfString.Count - 1
        For Counter = 0 To intItemCount
            ' Each item has its commas removed and is trimmed before ProperAmount; the output
            ' choices are the same as in MvSum.
            strData = lstOfString.Item(Counter).ToString.Replace(",", "").Trim
            fTotal += ProperAmount(strData)
        Next

        If Moneytary Then Return MakeMoney(fTotal.ToString)
        If MakeProperAmount Then Return ProperAmount(fTotal.ToString)

        Return Math.Round(fTotal, 0)

    End Function

    ''' <summary>
    ''' Changes the caller's list in place and returns nothing.
    ''' </summary>
    Public Shared Sub ListOfPrefix(ByRef lstRecords As List(Of String), ByVal strPrefix As String)

        Dim Counter As Integer
        Dim strValue As String
        For Counter = 0 To lstRecords.Count - 1
            strValue = lstRecords.Item(Counter).ToString
            strValue = strPrefix & strValue
            lstRecords.Item(Counter) = strValue
        Next

    End Sub

    Public Shared Function Abbreviate(ByVal StrOriginal As String, Optional ByVal bIncludeDots As Boolean = False) As String
        ' This function shall provide an abbreviation of a string
        ' e.g. Newland Park is abbreviated to "NP"

        On Error Resume Next
        Dim i As Long
        Dim arrWords() As String = New String() {}
        Dim intMax As Long
        Dim strOutput As String = ""
        arrWords = Split(StrOriginal, " ")
        intMax = UBound(arrWords)

        ' On Error Resume Next keeps any failure from stopping the loop. Empty words from repeated
        ' spaces add only their dot suffix, and the final Trim removes the trailing space, so
        ' "Newland Park" with dots gives "N. P.".
        For i = 0 To intMax
            strOutput = strOutput & Left(arrWords(i), 1) & IIf(bIncludeDots, ". ", "")
            Err.Clear()
        Next

        Abbreviate = Trim(strOutput)
        Err.Clear()
    End Function

    Public Shared Function OkScript(strForm As String, strAction As String) As String
        ' With strForm "Projects" and strAction "add" the script is
        ' window.location.href='Projects.aspx?action=add'; CancelScript returns the same text.
        Return "window.location.href='" & strForm & ".aspx?action=" & strAction & "';"
    End Function

    Public Shared Function CancelScript(strForm As String, strAction As String) As String
        Return OkScript(strForm, strAction)
    End Function

    Public Shared Function IsEmailValid(ByVal strEmail As String) As Boolean
        Dim expression As String
        ' The local part and each domain label must start and end with a letter or digit. The
        ' address must end with a dot followed by 2 to 9 letters.
        expression = "^([0-9a-zA-Z]([-\.\w]*[0-9a-zA-Z])*@([0-9a-zA-Z][-\w]*[0-9a-zA-Z]\.)+[a-zA-Z]{2,9})$"
        Return System.Text.RegularExpressions.Regex.IsMatch(strEmail, expression)
    End Function

    Public Shared Function QuoteString(strValue As String) As String
        ' Wraps the value in double-quote characters without escaping any quotes inside it.
        Return Quote + strValue + Quote
    End Function
    ''' <summary>
    ''' Cleans a value according to sFormat, which is compared case-insensitively. Empty strips a
    ''' fixed set of punctuation, Q removes single quotes, F turns /, \ and | into %, and C removes
    ''' commas. M removes commas and points, S keeps only ASCII letters and spaces, T strips points,
    ''' brackets, quotes, backticks, commas and @, and any other mode returns the value unchanged.
    ''' </summary>
    Public Shared Function Iconv(ByVal sValue As String, Optional sFormat As String = "") As String

        Dim sOutput As String
        Dim iLoop As Integer
        Dim sActChar As String
        Dim iPos As Integer
        Dim sTemp As String

        sOutput = sValue

        Select Case sFormat.ToUpper

            Case ""
                ' Letters, digits and spaces survive this mode, so "A-1/2 (x)" becomes "A12 x".
                sOutput = Replace(sOutput, ",", "")
                sOutput = Replace(sOutput, "/", "")
                sOutput = Replace(sOutput, ".", "")
                sOutput = Replace(sOutput, "(", "")
                sOutput = Replace(sOutput, ")", "")
                sOutput = Replace(sOutput, "~", "")
                sOutput = Replace(sOutput, ".", "")
                sOutput = Replace(sOutput, "@", "")
                sOutput = Replace(sOutput, "#", "")
                sOutput = Replace(sOutput, "$", "")
                sOutput = Replace(sOutput, "%", "")
                sOutput = Replace(sOutput, "^", "")
                sOutput = Replace(sOutput, "&", "")
                sOutput = Replace(sOutput, "*", "")
                sOutput = Replace(sOutput, "_", "")
                sOutput = Replace(sOutput, "-", "")
                sOutput = Replace(sOutput, "=", "")
                sOutput = Replace(sOutput, "|", "")
                sOutput = Replace(sOutput, "\", "")
                sOutput = Replace(sOutput, ":", "")
                sOutput = Replace(sOutput, ";", "")
                sOutput = Replace(sOutput, "<", "")
                sOutput = Replace(sOutput, ">", "")
                sOutput = Replace(sOutput, "?", "")
                sOutput = Replace(sOutput, "/", "")
                sOutput = Replace(sOutput, "'", "")
                sOutput = Replace(sOutput, "`", "")
                sOutput = Replace(sOutput, "+", "")
                sOutput = Replace(sOutput, "{", "")
                sOutput = Replace(sOutput, "}", "")
                sOutput = Replace(sOutput, "[", "")
                sOutput = Replace(sOutput, "]", "")
                sOutput = Replace(sOutput, Quote, "")
            Case "Q"
                sOutput = Replace(sOutput, "''", "")
                sOutput = Replace(sOutput, "'", "")
            Case "F"
                sOutput = Replace(sOutput, "/", "%")
                sOutput = Replace(sOutput, "\", "%")
                sOutput = Replace(sOutput, "|", "%")

            Case "C"
                sOutput = Replace(sOutput, ",", "")

            Case "M"
                ' Removing the point as well turns "1,234.50" into "123450".
                sOutput = Replace(sOutput, ",", "")
                sOutput = Replace(sOutput, ".", "")


            Case "S"

                iPos = Len(sOutput)

                ' Empty input returns at once. Otherwise each character is tested against the
                ' ranges, so "Ab-1 c" becomes "Ab c".
                If iPos = 0 Then
                    Iconv = sValue
                    Exit Function
                End If

                sTemp = ""

                For iLoop = 1 To iPos
                    sActChar = Mid(sOutput, iLoop, 1)

                    If sActChar = " " Then sTemp = sTemp & sActChar
                    If sActChar >= "a" AndAlso sActChar <= "z" Then sTemp = sTemp & sActChar
                    If sActChar >= "A" AndAlso sActChar <= "Z" Then sTemp = sTemp & sActChar

                Next

                sOutput = sTemp

            Case "T"
                sOutput = Replace(sOutput, ".", "")
                sOutput = Replace(sOutput, "[", "")
                sOutput = Replace(sOutput, "]", "")
                sOutput = Replace(sOutput, ".", "")
                sOutput = Replace(sOutput, Quote, "")
                sOutput = Replace(sOutput, "`", "")
                sOutput = Replace(sOutput, "'", "")
                sOutput = Replace(sOutput, ",", "")
                sOutput = Replace(sOutput, "@", "")
            Case Else

        End Select

        Return sOutput

    End Function

    Public Shared Function BuildUpdateCommand(TableName As String, strFields As String, PrimKeyField As String, Optional ByVal Delim As String = ";") As String
        Dim I As Integer
        Dim strSQLCmnd As String = ""
        Dim strWhere As String = ""
        Dim arrFields() As String = Split(strFields, Delim)
        Dim intMax As Integer = UBound(arrFields)
        For I = 0 To intMax
            strSQLCmnd = strSQLCmnd & arrFields(I) & " = @" & arrFields(I) & ", "
        Next

        ' Trim turns the trailing ", " into ",", so RemDelim can then drop it.
        strSQLCmnd = clsDL.RemDelim(strSQLCmnd.Trim, ",") & " WHERE " & PrimKeyField & " = @" & PrimKeyField

        Return "UPDATE [" & TableName & "] SET " & strSQLCmnd

    End Function

    Public Shared Function BuildInsertCommand(TableName As String, strFields As String, Optional ByVal Delim As String = ";") As String
        ' MvPrefixBy turns "Name;Age" into "@Name;@Age", and both lists are rejoined with commas,
        ' giving INSERT INTO [T] (Name,Age) VALUES (@Name,@Age).
        Dim strValues As String = clsDL.MvPrefixBy(strFields, "@", Delim)

        Return "INSERT INTO [" & TableName & "] (" & Replace(strFields, Delim, ",") & ") VALUES (" & Replace(strValues, Delim, ",") & ")"

    End Function

    Public Shared Function BuildSelectCommand(TableName As String, strFields As String, Optional ByVal Delim As String = ";") As String

        ' Fields are bracketed and joined with commas, so "Name;[Age]" gives SELECT [Name],[Age]
        ' FROM [T].
        Dim strNewFields As String = clsDL.MvBracket(strFields, Delim)

        Return "SELECT " & strNewFields & " FROM [" & TableName & "]"

    End Function


    ''' <summary>
    ''' Joins vArray from StartingAt to its last index; the default of 1 matches StrParse arrays,
    ''' whose slot 0 is unused. Items are trimmed by default. For {"", "a", "b", "c"} with ";" the
    ''' result is "a;b;c", or "c;b;a" with Reverse.
    ''' </summary>
    Public Shared Function MvFromArray(ByRef vArray() As String, Optional ByVal Delim As String = "", Optional ByVal StartingAt As Integer = 1, Optional ByVal TrimItem As Boolean = True, Optional ByVal Reverse As Boolean = False, Optional ByVal ExcludeBlank As Boolean = False) As String
        'This function shall create a string out of an array.

        If Len(Delim) = 0 Then Delim = VM

        MvFromArray = ""
        Dim Counter As Integer
        Dim strValue As String

        If Not IsArray(vArray) Then Exit Function

        Dim iMax As Integer

        iMax = UBound(vArray)

        For Counter = StartingAt To iMax
            strValue = vArray(Counter)
            If TrimItem Then strValue = strValue.Trim
            ' Skipping a blank last item leaves the previous item's delimiter at the end, and the
            ' RemDelim call at the end removes it.
            If ExcludeBlank And Len(strValue.Trim) = 0 Then Continue For
            If Counter = iMax Then
                MvFromArray = MvFromArray & strValue
            Else
                MvFromArray = MvFromArray & strValue & Delim
            End If
        Next

        ' Reverse throws away the forward result and rebuilds from the last index down, so the
        ' item at StartingAt is written last, without a delimiter.
        If Reverse Then
            MvFromArray = ""
            For Counter = iMax To StartingAt Step -1
                strValue = vArray(Counter)
                If TrimItem Then strValue = strValue.Trim
                If ExcludeBlank And Len(strValue.Trim) = 0 Then Continue For
                If Counter = StartingAt Then
                    MvFromArray = MvFromArray & strValue
                Else
                    MvFromArray = MvFromArray & strValue & Delim
                End If
            Next
        End If
        If ExcludeBlank Then MvFromArray = RemDelim(MvFromArray, Delim)

    End Function

    Public Shared Function MixedCase(ByVal origText As String) As String

        ' Return a version of the string with each
        ' word's first character converted to upper case
        ' and any other characters converted to lower case.
        ' Words are sequences of non-space characters.
        Dim words() As String = Split(origText, " ")
        ' Empty words from repeated spaces are left unchanged and put back by Join, so spacing is
        ' kept: "hELLO  wORLD" becomes "Hello  World".
        For i As Integer = 0 To words.Length - 1
            If words(i).Length > 0 Then
                words(i) = UCase$(Left$(words(i), 1)) & _
                    LCase$(Mid$(words(i), 2))
            End If
        Next i
        Return Join(words, " ")
    End Function

    ''' <summary>
    ''' Proper-cases each Delim item and each "|" sub-item, so "JOHN smith\mary-jane|DOE" becomes
    ''' "John Smith\Mary-jane|Doe". MixedCase on the whole item lowercases the text after "|", which
    ''' is why the sub-items are split and capitalised again.
    ''' </summary>
    Public Shared Function ProperCase(ByVal StrString As String, Optional ByVal Delim As String = "\") As String
        Dim Counter1 As Integer
        Dim Counter2 As Integer
        Dim arrMVData() As String = New String() {}
        Dim arrSVData() As String = New String() {}
        Dim strModified As String
        Dim strOriginal As String

        ReDim arrMVData(0 To 0)

        strOriginal = StrString.Trim

        ' StrParse fills slots 1 to ItemCount. The loop also visits the unset slot 0, but the
        ' final MvFromArray starts at 1, so slot 0 is left out of the result.
        Dim ItemCount As Integer = StrParse(arrMVData, strOriginal, Delim)

        For Counter1 = 0 To ItemCount
            arrMVData(Counter1) = MixedCase(arrMVData(Counter1))
            ReDim arrSVData(0 To 0)
            Dim ValueCount As Integer = StrParse(arrSVData, arrMVData(Counter1), "|")

            For Counter2 = 1 To ValueCount
                arrSVData(Counter2) = MixedCase(arrSVData(Counter2))
            Next

            arrMVData(Counter1) = clsDL.MvFromArray(arrSVData, "|")

        Next

        strModified = clsDL.MvFromArray(arrMVData, Delim)
        Return strModified
    End Function

    ''' <summary>
    ''' Keeps the first occurrence of each value in the original order, comparing case-sensitively;
    ''' using Contains makes the work grow with the square of the list size.
    ''' </summary>
    Public Shared Function ListRemoveDuplicates(ByVal oldList As List(Of String)) As List(Of String)

        Dim newList As New List(Of String)
        For Each s As String In oldList
            If Not newList.Contains(s) Then newList.Add(s)
        Next
        Return newList

    End Function

    ''' <summary>
    ''' Raises PropertyChanged with this instance as the sender and info as the property name.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
#End Region

#Region "===================================[ Array-Multivalue Functions ]==================================="

    ''' <summary>
    ''' Existing brackets are stripped before re-bracketing, so names already in brackets are not
    ''' doubled. The output is always joined with commas, whatever Delim is.
    ''' </summary>
    Public Shared Function MvBracket(ByVal fldNames As String, Optional ByVal Delim As String = ",")

        Dim arr() As String = Split(fldNames, Delim)

        For iLoop = 0 To UBound(arr)
            arr(iLoop) = "[" & arr(iLoop).Replace("[", "").Replace("]", "") & "]"
        Next
        Return Join(arr, ",")
    End Function

    ''' <summary>
    ''' The result of TryParseExact is ignored, so text that does not match the format exactly comes
    ''' back as DateTime.MinValue instead of raising an error. Passing Nothing as the provider means
    ''' the current culture is used, and IncludeTime expects a 24-hour " HH:mm:ss" part.
    ''' </summary>
    Public Shared Function ToDate(ByVal Value As String, Optional ByVal dFormat As String = "dd/MM/yyyy", Optional ByVal IncludeTime As Boolean = False) As DateTime

        Dim _dt As DateTime
        If Not IncludeTime Then
            DateTime.TryParseExact(Value, dFormat, Nothing, DateTimeStyles.None, _dt)
        Else
            DateTime.TryParseExact(Value, dFormat & " HH:mm:ss", Nothing, DateTimeStyles.None, _dt)
        End If

        Return _dt
    End Function

    ''' <summary>
    ''' Flattens every entry into its Delim-separated values and keeps each distinct value once, in
    ''' first-seen order. Empty entries are skipped, but an empty value inside an entry, as in
    ''' "a;;b", is kept once.
    ''' </summary>
    Public Shared Function SplitList(ByRef LstOfString As List(Of String), Optional ByVal Delim As String = ";") As List(Of String)
        Dim lstValues As New List(Of String)
        Dim counter1, intMax As Integer
        Dim intVMMax As Integer
        Dim Counter As Integer
        Dim strRecord As String
        Dim strValue As String
        Dim arrSplitString() As String = New String() {}

        intMax = LstOfString.Count - 1
        For counter1 = 0 To intMax

            strRecord = LstOfString.Item(counter1).ToString
            If Len(strRecord) > 0 Then
                arrSplitString = Split(strRecord, Delim)
                intVMMax = UBound(arrSplitString)
                For Counter = 0 To intVMMax
                    strValue = arrSplitString(Counter)
                    If Not lstValues.Contains(strValue) Then
                        lstValues.Add(Item:=strValue)
                    End If
                Next
            End If
        Next

        Return lstValues

    End Function

    ''' <summary>
    ''' Empty input, a blank masked value, or text that IsDate rejects all give an empty string.
    ''' </summary>
    Public Shared Function DateIconv(ByVal sDate As String, Optional ByVal bUse1967 As Boolean = True) As String
        'DD/MM/YYYY

        Dim sDay As String
        Dim sMonth As String
        Dim sYear As String
        Dim iDate As Long
        sDate = sDate.Trim
        If Len(sDate) = 0 Or sDate = "__/__/____" Then
            DateIconv = ""
            Exit Function
        End If

        Dim bIsdate = IsDate(sDate)

        If bIsdate Then
            If bUse1967 = True Then
                ' The result is the day count after the base date given to DateDiff, so the next
                ' day gives 1 and earlier dates give negative numbers.
                iDate = DateDiff(DateInterval.Day, CDate("December 31, 1967"), CDate(sDate))
                DateIconv = iDate.ToString
            Else
                ' Otherwise the slash-separated fields are taken by position and joined year
                ' first. A yyyyMMdd number therefore needs two-digit day and month fields in the
                ' input.
                sYear = MvField(sDate, 3, "/")
                sMonth = MvField(sDate, 2, "/")
                sDay = MvField(sDate, 1, "/")
                DateIconv = Val(sYear & sMonth & sDay)
            End If
        Else
            DateIconv = ""
        End If

    End Function

    ''' <summary>
    ''' Replaces the current thread's culture and UI culture with en-US using custom formats:
    ''' dd/MM/yyyy short dates, 12-hour times, and currency with symbol R, three decimals and comma
    ''' groups of three. The positive-infinity symbol is a space, so an infinite result prints
    ''' blank. Other threads keep their own culture.
    ''' </summary>
    Public Shared Sub FixCulture()

        Dim grpsize = New Integer() {3, 3, 3}

        Dim cultureEnUs = New CultureInfo("en-US")


        Dim dateTimeInfo = New DateTimeFormatInfo()
        dateTimeInfo.DateSeparator = "/"
        dateTimeInfo.LongDatePattern = "dd/MMM/yyyy"
        dateTimeInfo.ShortDatePattern = "dd/MM/yyyy"
        dateTimeInfo.LongTimePattern = "hh:mm:ss tt"
        dateTimeInfo.ShortTimePattern = "hh:mm tt"

        Dim numberInfo = New NumberFormatInfo()
        numberInfo.CurrencySymbol = "R"
        numberInfo.CurrencyDecimalDigits = 3
        numberInfo.CurrencyDecimalSeparator = "."
        numberInfo.CurrencyGroupSizes = grpsize
        numberInfo.CurrencyGroupSeparator = ","
        numberInfo.PositiveInfinitySymbol = " "

        cultureEnUs.DateTimeFormat = dateTimeInfo
        cultureEnUs.NumberFormat = numberInfo

        System.Threading.Thread.CurrentThread.CurrentCulture = cultureEnUs
        System.Threading.Thread.CurrentThread.CurrentUICulture = cultureEnUs

    End Sub

    Public Shared Function ArraySearch(ByRef varArray() As String, ByVal StrSearch As String) As Integer
        ' Returns the zero-based index of the first exact, case-sensitive match, or -1 if there is
        ' none.
        Return System.Array.IndexOf(varArray, StrSearch)
    End Function

    Public Shared Function MvSearch(ByVal strMV As String, ByVal StrSearch As String, ByVal Delimiter As String) As Integer

        Dim iPos As Integer
        Dim arr() As String = New String() {}

        arr = Split(strMV, Delimiter)

        iPos = ArraySearch(arr, StrSearch)

        ' Converts the result to a 1-based position, with 0 meaning not found; searching "a;b;c"
        ' for "b" gives 2.
        Return IIf(iPos = -1, 0, iPos + 1)

    End Function


    ''' <summary>
    ''' Takes field intPos from each entry with MvField, where fields count from 1, -1 is the last
    ''' and -2 the one before it. Returns the distinct values in first-seen order.
    ''' </summary>
    Public Shared Function ListPart(ByRef lstName As List(Of String), ByVal intPos As Integer, Optional ByVal Delim As String = "\") As List(Of String)

        Dim lstRecValues As New List(Of String)
        Dim counter1, intMax As Integer
        Dim strData As String

        intMax = lstName.Count - 1
        For counter1 = 0 To intMax

            strData = lstName.Item(counter1)
            strData = clsDL.MvField(strData, intPos, Delim)

            If Not lstRecValues.Contains(strData) Then
                lstRecValues.Add(Item:=strData)
            End If

        Next

        Return lstRecValues

    End Function

    Public Shared Function MvRemoveDuplicates(ByVal StrMvString As String, Optional Delim As String = ";") As String
        Dim lngCounter1 As Long
        Dim strdata As String
        Dim lngMax As Long
        Dim arr() As String = New String() {}

        Dim lstTemp As New List(Of String)
        ' Items are trimmed and blanks dropped before the duplicate check, so " b;a;;b " gives
        ' "b;a".
        arr = Split(StrMvString, Delim)
        lngMax = UBound(arr)

        For lngCounter1 = 0 To lngMax
            arr(lngCounter1) = Trim(arr(lngCounter1))
            If Len(arr(lngCounter1)) <= 0 Then Continue For
            If lstTemp.Contains(arr(lngCounter1)) Then Continue For
            lstTemp.Add(arr(lngCounter1))

        Next

        strdata = clsDL.MvFromCollection(lstTemp, Delim)

        Err.Clear()

        Return strdata
    End Function

    ''' <summary>
    ''' Gives the same result as String.Join: the delimiter goes only between items.
    ''' </summary>
    Public Shared Function MvFromCollection(ByRef objCollection As List(Of String), ByVal Delimiter As String) As String

        'This function shall convert a list of values to a single string converted with the delimeter specified

        Dim mvdata As String
        Dim counter1, lngMax As Long
        mvdata = ""

        lngMax = objCollection.Count - 1
        For counter1 = 0 To lngMax
            If counter1 = lngMax Then
                mvdata = mvdata & objCollection.Item(counter1)
            Else
                mvdata = mvdata & objCollection.Item(counter1) & Delimiter
            End If

            Err.Clear()

        Next

        MvFromCollection = mvdata

    End Function

    ''' <summary>
    ''' Returns items from startPos onward, counting from 1. NumOfItems -1 means up to the end, -2
    ''' stops before the last item, and a positive count takes that many items, so "a;b;c;d" from 2
    ''' for 2 gives "b;c". A range past the last item throws IndexOutOfRangeException.
    ''' </summary>
    Public Shared Function MvFromMv(ByVal strOriginalMv As String, ByVal startPos As Integer, Optional ByVal NumOfItems As Integer = -1, Optional ByVal Delim As String = "") As String
        Dim arrVMData() As String = New String() {}
        If Len(Delim) = 0 Then Delim = VM
        Dim strModifiedMV As String = ""
        Dim intItems As Integer

        ReDim arrVMData(0 To 0)
        Dim ItemCount As Integer = StrParse(arrVMData, strOriginalMv, Delim)

        If NumOfItems = -1 Then
            intItems = ItemCount
        ElseIf NumOfItems = -2 Then
            intItems = ItemCount - 1
        Else
            intItems = startPos + NumOfItems - 1
        End If

        For Counter As Integer = startPos To intItems
            If Counter = intItems Then
                strModifiedMV = strModifiedMV & arrVMData(Counter)
            Else
                strModifiedMV = strModifiedMV & arrVMData(Counter) & Delim
            End If
        Next

        Return strModifiedMV

    End Function


    ''' <summary>
    ''' Fields count from 1, with -1 for the last and -2 for the one before it. The result is
    ''' trimmed, and a position past the end gives an empty string. Position 0, values below -2, and
    ''' -2 on a single field all throw.
    ''' </summary>
    Public Shared Function MvField(ByVal strData As String, ByVal fldPos As Integer, ByVal Delim As String) As String

        Dim arrVMData() As String = New String() {}
        arrVMData = Split(strData, Delim)
        Dim ucount As Integer = arrVMData.Length - 1

        Select Case fldPos
            Case -1
                Return arrVMData(ucount).Trim
            Case -2
                Return arrVMData(ucount - 1).Trim
            Case Else
                If fldPos <= ucount + 1 Then
                    Return arrVMData(fldPos - 1).Trim
                Else
                    Return ""
                End If
        End Select

    End Function

    ''' <summary>
    ''' Each item is normalised by ProperAmount and items equal to "0.00" are dropped, so
    ''' "1;0;abc;2.5" gives "1.00;2.50".
    ''' </summary>
    Public Shared Function MvRemoveNoMoney(ByVal strValue As String, Optional ByVal Delim As String = "") As String

        If Len(Delim) = 0 Then Delim = VM

        Dim Counter As Integer
        Dim arrVMData() As String = New String() {}
        Dim strNewMV As String = ""

        ReDim arrVMData(0 To 0)
        Dim ItemCount As Integer = StrParse(arrVMData, strValue, Delim)

        For Counter = 1 To ItemCount
            arrVMData(Counter) = ProperAmount(arrVMData(Counter))
            If arrVMData(Counter) <> "0.00" Then
                strNewMV = strNewMV & arrVMData(Counter) & Delim
            End If
        Next

        MvRemoveNoMoney = RemDelim(strNewMV, Delim)

    End Function

    ''' <summary>
    ''' Items that are empty or only whitespace are dropped, and kept items are not trimmed.
    ''' </summary>
    Public Shared Function MvRemoveBlanks(ByVal strValue As String, Optional ByVal Delim As String = "") As String
        If Len(Delim) = 0 Then Delim = VM

        Dim Counter As Integer
        Dim arrVMData() As String = New String() {}
        Dim strNewMV As String = ""

        ReDim arrVMData(0 To 0)
        Dim ItemCount As Integer = StrParse(arrVMData, strValue, Delim)

        For Counter = 1 To ItemCount
            If Len(arrVMData(Counter).Trim) > 0 Then
                strNewMV = strNewMV & arrVMData(Counter) & Delim
            End If
        Next

        MvRemoveBlanks = RemDelim(strNewMV, Delim)

    End Function

    ''' <summary>
    ''' Walks the 1-based StrParse array backwards, so "a;b;c" gives "c;b;a".
    ''' </summary>
    Public Shared Function MvReverse(ByVal strValue As String, Optional ByVal Delim As String = "") As String

        If Len(Delim) = 0 Then Delim = VM

        Dim Counter As Integer
        Dim arrVMData() As String = New String() {}
        Dim strNewMV As String = ""

        ReDim arrVMData(0 To 0)
        Dim ItemCount As Integer = StrParse(arrVMData, strValue, Delim)

        For Counter = ItemCount To 1 Step -1
            strNewMV = strNewMV & arrVMData(Counter) & Delim
        Next

        MvReverse = RemDelim(strNewMV, Delim)

    End Function

    ''' <summary>
    ''' Splits strText into Retarray with items in slots 1 to n, leaves slot 0 unset, and returns n;
    ''' "a;b" gives {Nothing, "a", "b"} and 2. The ByRef array is replaced, so any earlier ReDim by
    ''' the caller has no effect. RedimensionTo, when given, resizes the array to that upper bound,
    ''' cutting it or extending it.
    ''' </summary>
    Public Shared Function StrParse(ByRef Retarray() As String, ByVal strText As String, ByVal Delimiter As String, Optional ByVal RedimensionTo As Integer = -1) As Integer

        Dim Counter As Integer
        Dim arrVMData() As String = New String() {}
        Dim intMax As Integer

        arrVMData = Split(strText, Delimiter)
        intMax = arrVMData.Length - 1
        ReDim Retarray(0 To intMax + 1)

        For Counter = 0 To intMax
            Retarray(Counter + 1) = arrVMData(Counter)
        Next

        If RedimensionTo <> -1 Then
            ReDim Preserve Retarray(0 To RedimensionTo)
        End If

        Return (arrVMData.Length)

    End Function

#End Region

#Region "===================================[ Constants ]==================================="

    Public Shared ReadOnly Property DateTimeDone() As String
        Get
            ' Current local time in dd/MM/yyyy order, with a 12-hour clock and an AM/PM
            ' designator.
            Return Format(Now, "dd/MM/yyyy hh:mm:ss tt")
        End Get
    End Property

    ''' <summary>
    ''' The default delimiter for the Mv functions whenever Delim is empty.
    ''' </summary>
    Public Shared ReadOnly Property VM() As String
        Get
            Return Chr(253).ToString
        End Get
    End Property

    Public Shared ReadOnly Property Quote() As String
        Get
            Return Chr(34).ToString
        End Get
    End Property
    Public Shared ReadOnly Property NL() As String
        Get
            Return Chr(13).ToString + Chr(10).ToString
        End Get
    End Property
    Public Shared ReadOnly Property KM() As String
        Get
            Return Chr(193).ToString
        End Get
    End Property

    Public Shared ReadOnly Property SM() As String
        Get
            Return Chr(252).ToString
        End Get
    End Property
    Public Shared ReadOnly Property FW() As String
        Get
            Return Chr(221).ToString
        End Get
    End Property

    Public Shared ReadOnly Property FM() As String
        Get
            Return Chr(254).ToString
        End Get
    End Property

    Public Shared ReadOnly Property RM() As String
        Get
            Return Chr(193).ToString
        End Get
    End Property

#End Region

#Region "===================================[ Friend Functions ]==================================="

    ''' <summary>
    ''' Removes exactly one trailing occurrence of Delimiter: "a;b;" gives "a;b", "a;;" gives "a;",
    ''' and "a;b" is unchanged. Delimiters longer than one character work because the comparison
    ''' uses the delimiter's length.
    ''' </summary>
    Public Shared Function RemDelim(ByVal DataObj As String, ByVal Delimiter As String) As String

        Dim DataObjLen, DelimeterLen As Integer

        DataObjLen = Len(DataObj)
        DelimeterLen = Len(Delimiter)

        Select Case Right$(DataObj, DelimeterLen)
            Case Delimiter
                RemDelim = Left$(DataObj, DataObjLen - DelimeterLen)
            Case Else
                RemDelim = DataObj
        End Select

    End Function

    Public Shared Function MvSort(ByVal vString As String, Optional ByVal Delim As String = "", Optional bAscending As Boolean = True) As String
        Dim vArray() As String
        vArray = Split(vString, Delim)
        ' Array.Sort compares text, so numbers sort character by character: "10;9;2" gives
        ' "10;2;9". Descending order is that result reversed.
        Array.Sort(vArray)
        If bAscending = False Then Array.Reverse(vArray)
        MvSort = String.Join(Delim, vArray)
    End Function

    ''' <summary>
    ''' MvFromList and ListToString both come down to String.Join over the list.
    ''' </summary>
    Public Shared Function MvFromList(ByRef LstName As List(Of String), Optional ByVal Delim As String = ";") As String

        MvFromList = ListToString(LstName, Delim)

    End Function

    Public Shared Function ListToString(ByRef LstName As List(Of String), Optional ByVal Delim As String = ";") As String

        ListToString = String.Join(Delim, LstName)

    End Function

    Public Shared Sub MyAlert(ByRef pg As System.Web.UI.Page, ByVal strMessage As String)

        ' The message is JavaScript-encoded with surrounding quotes, so quotes or line breaks
        ' inside it do not end the alert string. The closing tag's slash is added as Chr(47).
        Dim JavaScript As String = "<script language=JavaScript>"
        JavaScript = JavaScript & "alert(" & System.Web.HttpUtility.JavaScriptStringEncode(strMessage, True) & ");"
        JavaScript = JavaScript & "<" & Chr(47) & "script>"

        ' The block is registered under the key "clientScript", so later registrations with that
        ' key on the same page have no effect.
        If Not pg.ClientScript.IsStartupScriptRegistered("clientScript") Then
            pg.ClientScript.RegisterClientScriptBlock(pg.GetType(), "clientScript", JavaScript)
        End If

    End Sub

    Public Shared Function MVLastItem(ByVal StringMv As String, Optional ByVal Delim As String = "") As String
        ' This function shall return the last item of a multivalue

        MVLastItem = MvField(StringMv, -1, IIf(Len(Delim) = 0, VM, Delim))
    End Function

    Public Shared Function MvRest(ByVal strData As String, Optional ByVal startPos As Integer = 1, Optional ByVal Delim As String = "") As String
        MvRest = Rest(strData, startPos, Delim)

    End Function

    ''' <summary>
    ''' Joins the items from startPos to the end, so "a;b;c" from 2 gives "b;c". A startPos of -1
    ''' returns only the last item, trimmed. Empty input returns an empty string, and Delim defaults
    ''' to VM.
    ''' </summary>
    Public Shared Function Rest(ByVal strData As String, Optional ByVal startPos As Integer = 1, Optional ByVal Delim As String = "") As String

        Dim IntCounter, intItemCount As Integer
        Dim arrString() As String
        Dim strReply, strSubValue, strReturnValue As String

        strReply = ""
        strReturnValue = ""

        If Len(Delim) = 0 Then Delim = VM
        If Len(strData) = 0 Then
            Rest = strReply
            Exit Function
        End If

        ReDim arrString(0 To 0)
        intItemCount = StrParse(arrString, strData, Delim)
        Select Case startPos
            Case -1
                strReply = arrString(intItemCount).Trim
            Case Else
                strSubValue = ""
                For IntCounter = startPos To intItemCount
                    strSubValue = arrString(IntCounter)
                    strReturnValue = strReturnValue & strSubValue & Delim
                Next
                strReply = RemDelim(strReturnValue, Delim)

        End Select

        Rest = strReply

    End Function

    ''' <summary>
    ''' sFormat holds a direction, a pad character and a width. "R" pads on the left, any other
    ''' letter pads on the right; "#" pads with spaces and "%" with zeros. "7" with "R02" gives
    ''' "07", "abc" with "L#5" gives "abc  ", and data longer than the width keeps its leftmost
    ''' characters, so "12345" with "R03" gives "123".
    ''' </summary>
    Public Shared Function StrFormat(ByVal strData As String, ByVal sFormat As String, Optional strType As String = "") As String

        Dim sDirection As String
        Dim sPadChar As String
        Dim iWidth As Integer
        Dim iLen As Integer
        Dim sFinal As String
        Dim sTemp As String

        sDirection = Left$(sFormat, 1)
        sPadChar = Mid$(sFormat, 2, 1)
        iWidth = Val(Mid$(sFormat, 3))

        Select Case sPadChar
            Case "#"
                sPadChar = " "
            Case "%"
                sPadChar = "0"
        End Select

        ' With strType "M", empty data is treated as the amount "0.00" before padding.
        Select Case strData
            Case ""
                Select Case strType.ToUpper
                    Case "M"
                        strData = "0.00"
                End Select
        End Select

        iLen = Len(strData)

        Select Case iLen
            Case Is >= iWidth
                sFinal = Left$(strData, iWidth)
            Case Else
                sTemp = sPadChar
                sPadChar = StrDup(iWidth - iLen, sTemp)

                Select Case sDirection.ToUpper
                    Case "R"
                        sFinal = sPadChar & strData
                    Case Else
                        sFinal = strData & sPadChar
                End Select
        End Select

        Return sFinal

    End Function

    ''' <summary>
    ''' Normalises an amount string to two decimals. Spaces, asterisks and commas are removed, then
    ''' only digits, minus signs and points are kept, so "R 1,234.5*" becomes "1234.50". Input that
    ''' is empty or fully stripped becomes "0.00", a whole number gets ".00" added, and Reverse
    ''' negates the value.
    ''' </summary>
    Public Shared Function ProperAmount(ByVal strValue As String, Optional ByVal Reverse As Boolean = False) As String
        Dim ctr0 As Integer
        Dim newStrValue, HoldStr, strChar As String
        Dim intStrLen As Integer

        HoldStr = ""
        newStrValue = ""

        If Len(strValue) = 0 Then strValue = "0"

        strValue = strValue.Replace(" ", "")

        ' Added to get rid of bold star like this *2,909.59*
        strValue = strValue.Replace("*", "")
        strValue = strValue.Replace(",", "").Trim

        ' Scientific notation is converted first, because otherwise the digit filter below would
        ' turn "1E-05" into "1-05".
        If InStr(1, strValue, "E-") > 0 Then strValue = Format(strValue, "Fixed")

        intStrLen = Len(strValue)

        'Extract period
        For ctr0 = 1 To intStrLen

            strChar = Mid(strValue, ctr0, 1)

            Select Case strChar
                Case "-", ".", "0", "1", "2", "3", "4", "5", "6", "7", "8", "9"
                    newStrValue = newStrValue & strChar

            End Select

        Next

        strValue = newStrValue

        If Len(strValue) = 0 Then
            strValue = "0.00"
        End If

        If InStr(1, strValue, ".") = 0 Then
            strValue = strValue & ".00"
        End If

        If Reverse Then
            strValue = Val(strValue) * -1
        End If

        Return Format(strValue, "Fixed")
    End Function

    ''' <summary>
    ''' Returns a two-decimal amount with group separators, so "1234.5" gives "1,234.50" under a
    ''' culture that groups with commas. Reverse negates the value and normalises it again before
    ''' formatting.
    ''' </summary>
    Public Shared Function MakeMoney(ByVal strValue As String, Optional ByVal Reverse As Boolean = False) As String
        strValue = ProperAmount(strValue)
        If Reverse Then
            strValue = Val(strValue) * -1
            strValue = ProperAmount(strValue)
        End If
        Return Format(strValue, "Standard")

    End Function


    ''' <summary>
    ''' Without bStartWithYear, dots become slashes and the day, month and year parts are
    ''' zero-padded to 2, 2 and 4 characters. A value of eight characters with no separators is read
    ''' as ddMMyyyy. A one-digit year such as "8" is padded to "0008" and is not expanded further.
    ''' </summary>
    Public Shared Function CorrectDate(ByVal strDate As String, Optional ByVal bStartWithYear As Boolean = False) As String

        ' This function shall correct dates such as :
        ' 2/1/8 to 02/01/2008

        Dim strDD As String
        Dim strMM As String
        Dim strYY As String

        If bStartWithYear Then
            ' In year-first mode ";" and ":" also count as separators. The parts are read as year,
            ' month and day and reordered to day/month/year, and a value with no separator gives
            ' an empty string.
            strDate = strDate.Replace(";", ".")
            strDate = strDate.Replace(":", ".")

            If InStr(strDate, ".") > 0 Then
                strDD = MvField(strDate, 3, ".")
                strMM = MvField(strDate, 2, ".")
                strYY = MvField(strDate, 1, ".")

                strDD = StrFormat(strDD, "R02")
                strMM = StrFormat(strMM, "R02")
                strYY = StrFormat(strYY, "R04")

                strDate = strDD & "/" & strMM & "/" & strYY
            Else
                strDate = ""
            End If
        Else
            If InStr(strDate, ".") > 0 Then
                strDD = MvField(strDate, 1, ".")
                strMM = MvField(strDate, 2, ".")
                strYY = MvField(strDate, 3, ".")
                strDD = StrFormat(strDD, "R02")
                strMM = StrFormat(strMM, "R02")
                strYY = StrFormat(strYY, "R04")
                strDate = strDD & "/" & strMM & "/" & strYY
            End If

            If InStr(strDate, "/") > 0 Then
                strDD = MvField(strDate, 1, "/")
                strMM = MvField(strDate, 2, "/")
                strYY = MvField(strDate, 3, "/")
                strDD = StrFormat(strDD, "R02")
                strMM = StrFormat(strMM, "R02")
                strYY = StrFormat(strYY, "R04")
                strDate = strDD & "/" & strMM & "/" & strYY
            End If

            ' Shorter values without separators are left-padded with zeros to eight characters
            ' before being cut into the ddMMyyyy pieces.
            If Len(strDate) < 8 Then strDate = StrFormat(strDate, "R08")

            ' Date is like 13082007

            If Len(strDate) = 8 Then
                strDD = Left(strDate, 2)
                strMM = Mid(strDate, 3, 2)
                strYY = Right(strDate, 4)
                strDate = strDD & "/" & strMM & "/" & strYY
            End If
        End If

        Return strDate

    End Function

    Public Shared Function BeginningOfLastMonth(ByVal strDate As String) As String

        If Len(strDate) = 0 Then
            Return ""

        End If

        ' After CorrectDate, the date moves back one month and the day is set to 01. The month is
        ' not zero-padded, so month three gives "01/3/" followed by the year.
        strDate = CorrectDate(strDate)
        strDate = DateAdd(DateInterval.Month, -1, CDate(strDate))

        ' Let's get the starting of last month
        strDate = "01/" & Month(CDate(strDate)) & "/" & Year(CDate(strDate))

        Return strDate

    End Function

    Public Shared Function MonthYear(ByVal strDate As String) As String

        If Len(strDate) = 0 Then
            Return ""

        End If

        If IsDate(strDate) Then
            ' Gives the abbreviated month name, a hyphen and the four-digit year; text that IsDate
            ' rejects returns an empty string.
            Return Format(CDate(strDate), "MMM-yyyy")
        Else
            Return ""
        End If

    End Function

    Public Shared Function MvMakeMoney(ByVal strValue As String, Optional ByVal Delim As String = "") As String

        Dim Counter, intItemCount As Integer
        Dim arrVMData() As String = New String() {}
        If Len(Delim) = 0 Then Delim = VM

        ' StrParse's 1-based array is formatted from slot 1 and rejoined by MvFromArray. MakeMoney
        ' adds comma group separators, so with a "," delimiter the output could not be split back
        ' into the same items.
        intItemCount = StrParse(arrVMData, strValue, Delim)

        For Counter = 1 To intItemCount
            arrVMData(Counter) = MakeMoney(arrVMData(Counter))
        Next

        Return MvFromArray(arrVMData, Delim)

    End Function
#End Region

#Region "===================================[ NEW SUBS ]================================="
    ''' <summary>
    ''' Items are added untrimmed and duplicates are kept, so "a; b" gives "a" and " b".
    ''' </summary>
    Public Shared Function MvToList(strValues As String, Optional Delim As String = ";") As List(Of String)

        Dim arrVals() As String = New String() {}
        Dim lstVals As New List(Of String)
        Dim Counter, intItems As Integer
        intItems = StrParse(arrVals, strValues, Delim)
        For Counter = 1 To intItems
            lstVals.Add(arrVals(Counter))
        Next

        Return lstVals

    End Function
#End Region

End Class
