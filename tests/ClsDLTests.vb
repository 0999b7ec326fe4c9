Imports System.Drawing
Imports System.Globalization
Imports System.Threading

''' <summary>
''' Implements IDisposable because xUnit creates a new instance for each test and disposes it
''' afterwards. The fields capture the thread's cultures at construction and Dispose puts them back,
''' so UseCulture, FixCulture and the regional-settings test leave no culture behind for later
''' tests.
''' </summary>
Public Class ClsDLTests
    Implements IDisposable

    Private ReadOnly SavedCulture As CultureInfo = Thread.CurrentThread.CurrentCulture
    Private ReadOnly SavedUICulture As CultureInfo = Thread.CurrentThread.CurrentUICulture

    Public Sub Dispose() Implements IDisposable.Dispose
        Thread.CurrentThread.CurrentCulture = SavedCulture
        Thread.CurrentThread.CurrentUICulture = SavedUICulture
    End Sub

    ''' <summary>
    ''' Sets only CurrentCulture, which governs number and date formatting and parsing; tests that
    ''' call it expect en-US separators, ',' for thousands and '.' for decimals.
    ''' </summary>
    Private Shared Sub UseCulture(ByVal name As String)
        Thread.CurrentThread.CurrentCulture = New CultureInfo(name)
    End Sub

    ' ---------------------------------------------------------------- D1 multi-value strings
    <Fact>
    Public Sub MultiValueStringsSplitPickAndRejoin()
        ' Positions are 1-based and a negative one counts from the end, so -1 is c and -2 is b. A
        ' trailing delimiter adds one empty item (a;b; has 3), items come back trimmed, and a
        ' position past the end gives empty text.
        Assert.Equal(3, clsDL.MvCount("a;b;", ";"))
        Assert.Equal("b", clsDL.MvField("a; b ;c", 2, ";"))
        Assert.Equal("c", clsDL.MvField("a;b;c", -1, ";"))
        Assert.Equal("b", clsDL.MvField("a;b;c", -2, ";"))
        Assert.Equal("", clsDL.MvField("a;b;c", 4, ";"))
        Dim arr() As String = Nothing
        ' StrParse fills the array from index 1, leaves index 0 Nothing and returns the item
        ' count.
        Assert.Equal(2, clsDL.StrParse(arr, "a;b", ";"))
        Assert.Equal({Nothing, "a", "b"}, arr)
        Assert.Equal("b;c", clsDL.Rest("a;b;c", 2, ";"))
        Assert.Equal("c", clsDL.MvRest("a;b; c ", -1, ";"))
        Assert.Equal("", clsDL.Rest("a;b", 5, ";"))
        Assert.Equal("a;", clsDL.RemDelim("a;;", ";"))
        ' The third argument is a count: 2 takes b and c, -1 runs to the end, and -2 stops before
        ' the last item.
        Assert.Equal("b;c", clsDL.MvFromMv("a;b;c;d", 2, 2, ";"))
        Assert.Equal("b;c;d", clsDL.MvFromMv("a;b;c;d", 2, -1, ";"))
        Assert.Equal("b;c", clsDL.MvFromMv("a;b;c;d", 2, -2, ";"))
        ' ArraySearch is zero-based and case-sensitive, with -1 for absent; MvSearch is 1-based,
        ' with 0 for absent.
        Assert.Equal(1, clsDL.ArraySearch({"x", "y"}, "y"))
        Assert.Equal(-1, clsDL.ArraySearch({"x", "y"}, "Y"))
        Assert.Equal(2, clsDL.MvSearch("a;b;c", "b", ";"))
        Assert.Equal(0, clsDL.MvSearch("a;b;c", "z", ";"))
        Assert.Equal("""x""", clsDL.QuoteString("x"))
        ' An empty delimiter means VM for most of the family.
        Dim vm As String = clsDL.VM
        Assert.Equal("c" & vm & "b" & vm & "a", clsDL.MvReverse("a" & vm & "b" & vm & "c"))
        Assert.Equal("b" & vm & "c", clsDL.MvFromMv("a" & vm & "b" & vm & "c", 2))
        Assert.Equal("b", clsDL.Rest("a" & vm & "b", 2))
        ' clsFineUI carries the same helpers.
        Assert.Equal("b;c", clsFineUI.MvFromMv("a;b;c;d", 2, 2, ";"))
        Assert.Equal("b" & vm & "c", clsFineUI.MvFromMv("a" & vm & "b" & vm & "c", 2))
        Assert.Equal("c", clsFineUI.MvField("a;b; c ", -1, ";"))
        Assert.Equal("", clsFineUI.MvField("a;b", 3, ";"))
        Dim arr2() As String = Nothing
        Assert.Equal(3, clsFineUI.StrParse(arr2, "a;b;c", ";", 2))
        Assert.Equal({Nothing, "a", "b"}, arr2)
    End Sub

    <Fact>
    Public Sub MultiValueEditing()
        UseCulture("en-US")
        ' Items are trimmed, empty ones dropped, and each value is kept at its first position.
        Assert.Equal("a;b", clsDL.MvRemoveDuplicates(" a;b;;a ;b", ";"))
        Assert.Equal("a;b", clsDL.MvRemoveBlanks("a; ;b", ";"))
        ' Zero and non-numeric items are removed; the rest become two-decimal amounts without
        ' grouping, so 2,500 gives 2500.00.
        Assert.Equal("100.00;2500.00", clsDL.MvRemoveNoMoney("100;0;abc;2,500", ";"))
        ' By default numbers come first, the larger leading, and text comes last; False gives
        ' exactly the reverse order.
        Assert.Equal("10;9;a", clsDL.MvSort("9;a;10", ";"))
        Assert.Equal("a;9;10", clsDL.MvSort("9;a;10", ";", False))
        Assert.Equal("@a;@b", clsDL.MvPrefixBy("a;b", "@"))
        Assert.Equal("a;b", clsDL.MvFromItems(";", "a", "b"))
        Assert.Equal("", clsDL.MvFromItems(";"))
        ' Items are joined with a comma and keep their inner spaces; SqlTextBuilders shows that an
        ' item already in brackets is not wrapped again.
        Assert.Equal("[a],[ b]", clsDL.MvBracket("a; b", ";"))
        Dim arr() As String = {"x", " a ", "b"}
        ' Reading starts at index 1 by default, which skips x, and items are trimmed; a start of 0
        ' includes x.
        Assert.Equal("a|b", clsDL.MvFromArray(arr, "|"))
        Assert.Equal("x;a;b", clsDL.MvFromArray(arr, ";", 0))
    End Sub

    <Fact>
    Public Sub MvFromArrayReverseAndExcludeBlank()
        Dim arr() As String = {Nothing, "a", "b", "c"}
        ' Reverse gives the reversed list only, not the forward list followed by it.
        Assert.Equal("c;b;a", clsDL.MvFromArray(arr, ";", 1, True, True))
        ' A blank last item that is left out leaves no trailing delimiter.
        Dim blanks() As String = {Nothing, "a", " ", "b", ""}
        ' A whitespace-only item also counts as blank: from index 1, the list a, ' ', b, '' leaves
        ' a and b, or b and a when reversed.
        Assert.Equal("a;b", clsDL.MvFromArray(blanks, ";", 1, True, False, True))
        Assert.Equal("b;a", clsDL.MvFromArray(blanks, ";", 1, True, True, True))
    End Sub

    <Fact>
    Public Sub ListsOfStrings()
        ' Empty items are kept, and MvToList and MvFromList use ';' without being given a
        ' delimiter.
        Dim lst As List(Of String) = clsDL.MvToList("a;;b")
        Assert.Equal({"a", "", "b"}, lst)
        Assert.Equal("a||b", clsDL.ListToString(lst, "|"))
        Assert.Equal("a;;b", clsDL.MvFromList(lst))
        Assert.Equal("a;b", clsDL.MvFromCollection(New List(Of String) From {"a", "b"}, ";"))
        ' Comparison keeps case, so B survives next to b; order follows first occurrence.
        Assert.Equal({"b", "a", "B"}, clsDL.ListRemoveDuplicates(New List(Of String) From {"b", "a", "b", "B"}))
        Dim paths As New List(Of String) From {"x\one", "y\two", "x\three"}
        ' Parts are split on the backslash; 1 is the first part and -1 the last.
        Assert.Equal({"x", "y"}, clsDL.ListPart(paths, 1))
        Assert.Equal({"one", "two", "three"}, clsDL.ListPart(paths, -1))
        clsDL.ListOfPrefix(paths, "C:\")
        Assert.Equal("C:\x\one", paths(0))
        ' SplitList keeps each value once, also when it holds capitals.
        Dim recs As New List(Of String) From {"A;b", "", "A;b;c"}
        ' Each record is split on ';', empty records are skipped, and repeated values are kept
        ' once, giving A, b, c.
        Assert.Equal({"A", "b", "c"}, clsDL.SplitList(recs))
    End Sub

    <Fact>
    Public Sub MultiValueEdgeCases()
        ' MVLastItem with its default delimiter reads VM like the rest of the family.
        Assert.Equal("b", clsDL.MVLastItem("a" & clsDL.VM & "b"))
        Assert.Equal("c", clsDL.MVLastItem("a,b,c", ","))
        ' MvField: position 0 and -2 of a single item are out of range.
        Assert.Throws(Of IndexOutOfRangeException)(Function() clsDL.MvField("a;b", 0, ";"))
        Assert.Throws(Of IndexOutOfRangeException)(Function() clsDL.MvField("a", -2, ";"))
        ' MvFromMv past the last item.
        Assert.Throws(Of IndexOutOfRangeException)(Function() clsDL.MvFromMv("a;b", 2, 3, ";"))
        Assert.Equal("", clsDL.Rest("", 1, ";"))
    End Sub

    ' ---------------------------------------------------------------- D2 money, numbers and status
    <Fact>
    Public Sub MoneyAndPercentages()
        UseCulture("en-US")
        ' The currency symbol and grouping are stripped and two decimals kept; MakeMoney puts
        ' grouping back.
        Assert.Equal("1234.50", clsDL.ProperAmount("R 1,234.5"))
        Assert.Equal("1,234.50", clsDL.MakeMoney("1234.5"))
        ' MvSum reads ';' by default and gives an ungrouped two-decimal total, and the True flag
        ' groups it; ListSum skips the non-number x.
        Assert.Equal("1500.50", clsDL.MvSum("1,200.50;300"))
        Assert.Equal("1,500.50", clsDL.MvSum("1,200.50;300", ";", True))
        Assert.Equal("1500.50", clsDL.ListSum(New List(Of String) From {"1,200.50", "300", "x"}))
        Assert.Equal("1,234.50;300.00", clsDL.MvMakeMoney("1234.5;300", ";"))
        Assert.Equal(0.15, clsDL.Percent("15%"), 6)
        ' PercentageOf takes the base first, so 50 of 200 is 25; ExpenditurePercentage(800, 200)
        ' is likewise 200 as a share of 800.
        Assert.Equal("25", clsDL.PercentageOf("200", "50"))
        Assert.Equal(25.0, clsDL.ExpenditurePercentage(800, 200))
        ' ProgressRAG is red when its first argument is below the second and green when above.
        ' ExpenditureRAG is green when the first is above and red when below. Equal values give
        ' orange in both.
        Assert.Equal("red", clsDL.ProgressRAG(40, 50))
        Assert.Equal("green", clsDL.ProgressRAG(60, 50))
        Assert.Equal("orange", clsDL.ProgressRAG(50, 50))
        Assert.Equal("green", clsDL.ExpenditureRAG(100, 80))
        Assert.Equal("red", clsDL.ExpenditureRAG(100, 120))
        Assert.Equal("orange", clsDL.ExpenditureRAG(100, 100))
        Assert.Equal("07", clsDL.StrFormat("7", "R02"))
        ' Digits are zero-padded on the left to ten and grouped 3-3-4, so 12345 becomes 0000012345
        ' and then 000 001 2345; text already in that shape is kept.
        Assert.Equal("000 001 2345", clsDL.TelephoneMask("12345"))
        Assert.Equal("082 555 1234", clsDL.TelephoneMask("082 555 1234"))
    End Sub

    <Fact>
    Public Sub MoneyRulesAndEdges()
        UseCulture("en-US")
        ' ProperAmount: empty, reversed sign, exponent text, stars and percent signs.
        Assert.Equal("0.00", clsDL.ProperAmount(""))
        Assert.Equal("0.00", clsDL.ProperAmount("abc"))
        ' The True flag negates the amount; stars around a figure are stripped, while exponent
        ' notation comes out as 0.00.
        Assert.Equal("-1200.00", clsDL.ProperAmount("1200", True))
        Assert.Equal("0.00", clsDL.ProperAmount("1.5E-05"))
        Assert.Equal("2909.59", clsDL.ProperAmount("*2,909.59*"))
        Assert.Equal("-1,234.50", clsDL.MakeMoney("1234.5", True))
        ' MvSum's third and fourth flags; rounding is to even.
        Assert.Equal("1500", clsDL.MvSum("1,200.50;300", ";", False, False))
        Assert.Equal("0.00", clsDL.ListSum(New List(Of String)))
        ' MvMakeMoney with its default delimiter reads VM.
        Dim vm As String = clsDL.VM
        Assert.Equal("1.00" & vm & "2.00", clsDL.MvMakeMoney("1" & vm & "2"))
        ' Percentages: round to even, unrounded, zero base.
        Assert.Equal("12", clsDL.PercentageOf("8", "1"))
        Assert.Equal("12.5", clsDL.PercentageOf("8", "1", False))
        Assert.Equal(12.5, clsDL.ExpenditurePercentage(800, 100, False))
        ' A zero base is divided as Double and gives positive infinity, not an exception; NaN
        ' inputs give the colour gray.
        Assert.True(Double.IsPositiveInfinity(clsDL.ExpenditurePercentage(0, 100)))
        Assert.Equal("gray", clsDL.ProgressRAG(Double.NaN, 1))
        Assert.Equal("gray", clsDL.ExpenditureRAG(1, Double.NaN))
        ' StrFormat: space and zero padding codes, cutting, money type.
        Assert.Equal("ab  ", clsDL.StrFormat("ab", "L#4"))
        Assert.Equal("007", clsDL.StrFormat("7", "R%3"))
        Assert.Equal("123", clsDL.StrFormat("12345", "R03"))
        Assert.Equal(" 0.00", clsDL.StrFormat("", "R#5", "M"))
    End Sub

    ' ---------------------------------------------------------------- D3 arithmetic expressions
    <Fact>
    Public Sub ArithmeticExpressions()
        UseCulture("en-US")
        Assert.Equal(14.0, clsDL.MathResult("2 + 3 * 4"))
        Assert.Equal(15.0, clsDL.MathResult("5", "*", "3"))
        Assert.Equal(20.0, clsDL.MathResult("(2+3)*4"))
        Assert.Equal(120.0, clsDL.Factorial(5))
    End Sub

    <Fact>
    Public Sub ArithmeticPrecedenceSignsAndFunctions()
        UseCulture("en-US")
        ' - and / associate left, so 10-4-3 is 3. ^ binds tighter than * and also associates left,
        ' so 2^3^2 is 64, not 512. \ and % bind looser than *, so 7\2*2 is 7\4 = 1 and 10%4*2 is
        ' 10%8 = 2.
        Assert.Equal(3.0, clsDL.MathResult("10-4-3"))
        Assert.Equal(4.0, clsDL.MathResult("8/4*2"))
        Assert.Equal(18.0, clsDL.MathResult("2*3^2"))
        Assert.Equal(64.0, clsDL.MathResult("2^3^2"))
        Assert.Equal(1.0, clsDL.MathResult("7\2*2"))
        Assert.Equal(2.0, clsDL.MathResult("10%4*2"))
        ' % keeps fractions, so 5.5 mod 2 is 1.5. \ is integer division: 7.5\2 is expected as 4,
        ' which matches 7.5 being rounded to even (8) before dividing.
        Assert.Equal(1.5, clsDL.MathResult("5.5%2"))
        Assert.Equal(4.0, clsDL.MathResult("7.5\2"))
        ' Signs
        Assert.Equal(-6.0, clsDL.MathResult("2*-3"))
        Assert.Equal(-5.0, clsDL.MathResult("-(2+3)"))
        Assert.Equal(5.0, clsDL.MathResult("--5"))
        Assert.Equal(1.0, clsDL.MathResult("(2)-1"))
        Assert.Equal(0.5, clsDL.MathResult("2^-1"))
        Assert.Equal(5.0, clsDL.MathResult("3-(-2)"))
        Assert.Equal(2.0, clsDL.MathResult("+2"))
        ' Functions, any case, nested
        Assert.Equal(0.0, clsDL.MathResult("sin(0)"))
        Assert.Equal(1.0, clsDL.MathResult("COS(0)"))
        Assert.Equal(0.0, clsDL.MathResult("tan(0)"))
        Assert.Equal(25.0, clsDL.MathResult("sqrt(16)*factorial(3)+1"))
        Assert.Equal(3.0, clsDL.MathResult("sqrt(sqrt(81))"))
        ' Empty text and division by zero
        Assert.Equal(0.0, clsDL.MathResult(""))
        Assert.True(Double.IsPositiveInfinity(clsDL.MathResult("1/0")))
    End Sub

    <Fact>
    Public Sub ArithmeticErrors()
        UseCulture("en-US")
        Assert.Contains("Too many close", Assert.Throws(Of FormatException)(Function() clsDL.MathResult("1)+(2")).Message)
        Assert.Contains("Missing close", Assert.Throws(Of FormatException)(Function() clsDL.MathResult("(1+2")).Message)
        ' An unknown function is named in the message. Bare text such as abc, and a bracket right
        ' after a number, are also FormatExceptions, since there is no implied multiplication.
        Assert.Contains("'foo(2)'", Assert.Throws(Of FormatException)(Function() clsDL.MathResult("foo(2)")).Message)
        Assert.Throws(Of FormatException)(Function() clsDL.MathResult("2+abc"))
        Assert.Throws(Of FormatException)(Function() clsDL.MathResult("2(3)"))
        Assert.Throws(Of DivideByZeroException)(Function() clsDL.MathResult("1\0"))
        Assert.Throws(Of NullReferenceException)(Function() clsDL.MathResult("1", Nothing))
        ' Factorial rejects fractions, inside an expression as well; 0 and negative numbers give
        ' 1, and 171 overflows to infinity because 171! exceeds Double.MaxValue.
        Assert.Throws(Of ArgumentException)(Function() clsDL.Factorial(2.5))
        Assert.Throws(Of ArgumentException)(Function() clsDL.MathResult("factorial(1.5)"))
        Assert.Equal(1.0, clsDL.Factorial(0))
        Assert.Equal(1.0, clsDL.Factorial(-3))
        Assert.True(Double.IsPositiveInfinity(clsDL.Factorial(171)))
    End Sub

    ' ---------------------------------------------------------------- D4 text
    <Fact>
    Public Sub TextHelpers()
        Assert.Equal("Total Budget", clsDL.SplitCapitalizedWords("TotalBudget"))
        Assert.Equal("A B C", clsDL.SplitCapitalizedWords("ABC"))
        Assert.Equal("", clsDL.SplitCapitalizedWords(Nothing))
        Assert.Equal("NP", clsDL.Abbreviate("Newland Park"))
        Assert.Equal("N. P.", clsDL.Abbreviate("Newland Park", True))
        ' MixedCase lowercases all but each word's first letter and keeps double spaces.
        ' ProperCase also treats | and \ as word breaks and trims the spaces around |.
        Assert.Equal("Mcdonald  Old", clsDL.MixedCase("mcDONALD  old"))
        Assert.Equal("New York|Cape\John Smith", clsDL.ProperCase(" new york | cape\jOHN smith"))
        Assert.Equal("New|York", clsDL.ProperCase("new|york"))
        Assert.Equal("window.location.href='Projects.aspx?action=new';", clsDL.OkScript("Projects", "new"))
        Assert.Equal(clsDL.OkScript("P", "x"), clsDL.CancelScript("P", "x"))
        ' Dots and hyphens are allowed, a plus sign is not, the domain needs a dot, and a leading
        ' dot is rejected.
        Assert.True(clsDL.IsEmailValid("jo.smith-1@mail.example.co.za"))
        Assert.False(clsDL.IsEmailValid("jo+x@example.com"))
        Assert.False(clsDL.IsEmailValid("jo@example"))
        Assert.False(clsDL.IsEmailValid(".jo@example.com"))
    End Sub

    <Fact>
    Public Sub IconvFormats()
        ' With no code, slashes, hyphens, brackets and dots are removed while letters, digits and
        ' spaces stay; M removes both comma and point, so 1,234.50 becomes 123450.
        Assert.Equal("AB12 x", clsDL.Iconv("A/B-12 (x)."))
        Assert.Equal("Its", clsDL.Iconv("It''s'", "q"))
        Assert.Equal("a%b%c%d", clsDL.Iconv("a/b\c|d", "F"))
        Assert.Equal("1234.5", clsDL.Iconv("1,234.5", "C"))
        Assert.Equal("123450", clsDL.Iconv("1,234.50", "M"))
        ' S keeps plain letters and spaces only, dropping digits, the hyphen and the accented
        ' letter; an unknown code such as Z returns the text unchanged.
        Assert.Equal("abc D", clsDL.Iconv("abc 12-Dé", "S"))
        Assert.Equal("", clsDL.Iconv("", "S"))
        Assert.Equal("ab", clsDL.Iconv("[a.'b'],@", "T"))
        Assert.Equal("a/b", clsDL.Iconv("a/b", "Z"))
    End Sub

    ' ---------------------------------------------------------------- D5 dates and culture
    <Fact>
    Public Sub DatesUnderTheFixedCulture()
        ' FixCulture changes the thread culture to day-first short dates and a currency format of
        ' R with three decimals, which the next asserts check.
        clsDL.FixCulture()
        Assert.Equal("dd/MM/yyyy", Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern)
        Assert.Equal("R1,234.500", (1234.5).ToString("C"))
        Assert.Equal("25/12/2020", clsDL.DateToDDMMYYYY("25/12/2020"))
        Assert.Equal(New Date(2020, 12, 25), clsDL.ToDate("25/12/2020"))
        ' The day count takes 31/12/1967 as day 0, so 01/01/1968 is 1; with False, the date comes
        ' back as yyyyMMdd.
        Assert.Equal("1", clsDL.DateIconv("01/01/1968"))
        Assert.Equal("20201225", clsDL.DateIconv("25/12/2020", False))
        ' Fields are padded to two digits. DateRulesAndCultures shows that short years are
        ' zero-padded, not expanded (2/1/8 gives 0008), and that eight or seven digits read as
        ' ddMMyyyy with a one-digit day.
        Assert.Equal("02/01/2008", clsDL.CorrectDate("2.1.2008"))
        Assert.Equal("01/12/2019", clsDL.BeginningOfLastMonth("15/01/2020"))
        Assert.Equal("Mar-2020", clsDL.MonthYear("15/03/2020"))
        Dim done As String = clsDL.DateTimeDone
        Assert.Matches("^\d\d/\d\d/\d{4} \d\d:\d\d:\d\d (AM|PM)$", done)
    End Sub

    <Fact>
    Public Sub DateRulesAndCultures()
        UseCulture("en-US")
        ' Input is read in the current culture, so under en-US 12/25/2020 is 25 December, while
        ' 25/12/2020 cannot be read and throws InvalidCastException.
        Assert.Equal("25/12/2020", clsDL.DateToDDMMYYYY("12/25/2020"))
        Assert.Equal("", clsDL.DateToDDMMYYYY(""))
        Assert.Throws(Of InvalidCastException)(Function() clsDL.DateToDDMMYYYY("25/12/2020"))
        ' ToDate: other pattern, with time, unreadable text.
        Assert.Equal(New Date(2020, 12, 25), clsDL.ToDate("2020-12-25", "yyyy-MM-dd"))
        ' With the time flag, only a 24-hour time with seconds is read; 1:05 PM, like any
        ' unreadable text, gives DateTime.MinValue instead of throwing.
        Assert.Equal(New Date(2020, 12, 25, 13, 5, 9), clsDL.ToDate("25/12/2020 13:05:09", , True))
        Assert.Equal(DateTime.MinValue, clsDL.ToDate("25/12/2020 1:05 PM", , True))
        Assert.Equal(DateTime.MinValue, clsDL.ToDate("not a date"))
        ' DateIconv: before the base date, empty mask, not a date.
        Assert.Equal("0", clsDL.DateIconv("12/31/1967"))
        Assert.Equal("-1", clsDL.DateIconv("12/30/1967"))
        Assert.Equal("", clsDL.DateIconv("__/__/____"))
        Assert.Equal("", clsDL.DateIconv("31/31/2020"))
        ' CorrectDate: short fields, undelimited, year first.
        Assert.Equal("02/01/0008", clsDL.CorrectDate("2/1/8"))
        Assert.Equal("13/08/2007", clsDL.CorrectDate("13082007"))
        Assert.Equal("01/08/2007", clsDL.CorrectDate("1082007"))
        Assert.Equal("05/01/2020", clsDL.CorrectDate("2020;1:5", True))
        Assert.Equal("", clsDL.CorrectDate("2020/1/5", True))
        Assert.Equal("", clsDL.BeginningOfLastMonth(""))
        Assert.Equal("", clsDL.MonthYear("nonsense"))
        Assert.Equal("", clsDL.MonthYear(""))
    End Sub

    <Fact>
    Public Sub RegionalSettingsSetTheCultureAndTheRegistry()
        ' Writes to the real HKEY_CURRENT_USER key; the previous sShortDate is read first and
        ' written back in Finally, but only if one existed.
        Const key As String = "HKEY_CURRENT_USER\Control Panel\International"
        Dim before As Object = Microsoft.Win32.Registry.GetValue(key, "sShortDate", Nothing)
        Try
            UseCulture("en-US")
            ' The call also switches the thread culture to en-ZA; with no argument it writes
            ' dd/MM/yyyy.
            clsDL.RegionalSettingsUpdateShortDate("yyyy-MM-dd")
            Assert.Equal("en-ZA", Thread.CurrentThread.CurrentCulture.Name)
            Assert.Equal("yyyy-MM-dd", Microsoft.Win32.Registry.GetValue(key, "sShortDate", Nothing))
            clsDL.RegionalSettingsUpdateShortDate()
            Assert.Equal("dd/MM/yyyy", Microsoft.Win32.Registry.GetValue(key, "sShortDate", Nothing))
        Finally
            If before IsNot Nothing Then Microsoft.Win32.Registry.SetValue(key, "sShortDate", before)
        End Try
    End Sub

    ' ---------------------------------------------------------------- D6 colours and enums
    Private Enum Small As Byte
        One = 1
        Big = 200
    End Enum

    <Fact>
    Public Sub ColoursAndEnums()
        Dim names As List(Of String) = clsDL.Colors()
        Assert.Equal([Enum].GetNames(GetType(KnownColor)).Length, names.Count)
        Assert.Contains("Red", names)
        Assert.Contains("ActiveBorder", names)
        ' Colours are compared through ToArgb because one read from hex text need not be the named
        ' Red, and Color equality also compares names.
        Assert.Equal(Color.Red.ToArgb, clsDL.SystemDrawingColorFromHTMLColor("#FF0000").ToArgb)
        Assert.Equal(Color.Blue.ToArgb, clsDL.SystemDrawingColorFromHTMLColor("Blue").ToArgb)
        Assert.Equal(Color.Red, clsDL.KnownColorToSystemColor(KnownColor.Red))
        Assert.Equal("Sunday,Monday,Tuesday,Wednesday,Thursday,Friday,Saturday",
                     String.Join(",", clsDL.EnumToList(Of DayOfWeek)()))
    End Sub

    <Fact>
    Public Sub ColourAndEnumErrors()
        Assert.ThrowsAny(Of Exception)(Function() clsDL.SystemDrawingColorFromHTMLColor("nonsense"))
        Assert.Throws(Of ArgumentException)(Function() clsDL.EnumToList(Of Integer)())
        Assert.Throws(Of ArgumentException)(Function() clsDL.EnumToList(Of String)())
        Assert.Equal("One,Big", String.Join(",", clsDL.EnumToList(Of Small)()))
    End Sub

    ' ---------------------------------------------------------------- D8 reflection
    Public Class Sample
        Public Property Name As String = "n"
        Public Property Amount As Integer
        Public ReadOnly Property Fixed As String = "f"
        Private _hidden As String = ""
        Public WriteOnly Property Secret As String
            Set(value As String)
                _hidden = value
            End Set
        End Property
        Public ReadOnly Property Hidden As String
            Get
                Return _hidden
            End Get
        End Property
    End Class

    <Fact>
    Public Sub PropertiesByName()
        Dim s As New Sample
        clsDL.PropertySet(s, "Name", "Anna")
        Assert.Equal("Anna", clsDL.PropertyGet(s, "Name"))
        Assert.Equal(GetType(Integer), clsDL.PropertyGetType(s, "Amount"))
    End Sub

    <Fact>
    Public Sub PropertyMissingReadOnlyWriteOnlyAndWrongType()
        Dim s As New Sample
        ' Missing and read-only properties are skipped silently, and the name match is
        ' case-sensitive, so name does not reach Name. Write-only properties can be set but read
        ' back as Nothing. No conversion is done, so a String for the Integer Amount throws.
        clsDL.PropertySet(s, "Missing", "x")
        clsDL.PropertySet(s, "Fixed", "x")
        Assert.Equal("f", s.Fixed)
        clsDL.PropertySet(s, "name", "lower")
        Assert.Equal("n", s.Name)
        clsDL.PropertySet(s, "Secret", "s")
        Assert.Equal("s", s.Hidden)
        Assert.Null(clsDL.PropertyGet(s, "Missing"))
        Assert.Null(clsDL.PropertyGet(s, "Secret"))
        Assert.Null(clsDL.PropertyGetType(s, "Missing"))
        Assert.Throws(Of ArgumentException)(Sub() clsDL.PropertySet(s, "Amount", "12"))
    End Sub

    ' ---------------------------------------------------------------- D9 SQL text builders
    <Fact>
    Public Sub SqlTextBuilders()
        ' Column names come from a ';' list by default. INSERT and UPDATE use each name as an @
        ' parameter, UPDATE's key becomes the WHERE parameter, and SELECT brackets each name
        ' without doubling brackets already present.
        Assert.Equal("INSERT INTO [T] (a,b) VALUES (@a,@b)", clsDL.BuildInsertCommand("T", "a;b"))
        Assert.Equal("INSERT INTO [T] (a,b) VALUES (@a,@b)", clsDL.BuildInsertCommand("T", "a,b", ","))
        Assert.Equal("UPDATE [T] SET a = @a, b = @b WHERE id = @id", clsDL.BuildUpdateCommand("T", "a;b", "id"))
        Assert.Equal("UPDATE [T] SET a = @a WHERE id = @id", clsDL.BuildUpdateCommand("T", "a", "id", ","))
        Assert.Equal("SELECT [Name],[Amount] FROM [T]", clsDL.BuildSelectCommand("T", "Name;[Amount]"))
        Assert.Equal("SELECT [a],[b] FROM [T]", clsDL.BuildSelectCommand("T", "a|b", "|"))
        Assert.Equal("[a],[b]", clsDL.MvBracket("[a],b"))
    End Sub
End Class
