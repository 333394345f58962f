' Builds a date-picker popup that writes the chosen date back into a field of the page that opened
' it. Page_Load first swaps the thread culture to a Hijri or Gregorian calendar, so every later
' date formatting and parsing runs in that calendar. It then fills the month and year drop-downs
' on the first request and seeds the calendar from the "date" query value. Choosing a month or
' year moves the visible month. Picking a day writes a script that sets the opener's "tgtID"
' element and closes the window.
Imports System.Globalization
Imports System.Threading
Imports System.Web.UI.WebControls

Public Class Calender8
    Inherits InternationalizedPage

    Protected Overrides Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        LblMonth.Text = m_strings.GetString("STR_MONTH")
        LblYear.Text = m_strings.GetString("STR_YEAR")
        Page.Title = m_strings.GetString("STR_CALENDAR_PAGE_TITLE")

        ' The culture must be replaced before any ToString call below, since month names, year
        ' bounds and the selected-date text are all formatted through the thread's current
        ' calendar.
        If UsingHijri() Then
            Dim hijriCultureInfo As CultureInfo = New CultureInfo(Thread.CurrentThread.CurrentCulture.IetfLanguageTag)
            hijriCultureInfo.DateTimeFormat.Calendar = New HijriCalendar()
            ' Fixes the "d" pattern used by initCalendar and myCalendar_SelectionChanged to
            ' day/month/year under the Hijri calendar.
            hijriCultureInfo.DateTimeFormat.ShortDatePattern = "dd/MM/yyyy"
            Thread.CurrentThread.CurrentCulture = hijriCultureInfo
            Thread.CurrentThread.CurrentUICulture = hijriCultureInfo
        Else
            Dim gregorianCultureInfo As CultureInfo = New CultureInfo(Thread.CurrentThread.CurrentCulture.IetfLanguageTag)
            gregorianCultureInfo.DateTimeFormat.Calendar = New GregorianCalendar
            Thread.CurrentThread.CurrentCulture = gregorianCultureInfo
            Thread.CurrentThread.CurrentUICulture = gregorianCultureInfo
        End If

        'operations that are performed once
        If Not (Page.IsPostBack) Then
            'Default the Month  Dropdown list
            For i = 0 To 11
                ' The year is only a carrier for each month; "MMMM" gives the name in the current
                ' culture's calendar and language.
                dropDownMonth.Items.Add(New ListItem(New DateTime(2009, i + 1, 1).ToString("MMMM")))
            Next

            'Default the Year Dropdown list
            Dim CurrentYear As Integer = Integer.Parse(DateTime.Now.ToString("yyyy"))

            ' Both bounds are formatted through the current calendar, so under the Hijri culture
            ' the year list holds Hijri years rather than 1753 to 2100.
            For i = Integer.Parse(New DateTime(1753, 1, 1).ToString("yyyy")) To Integer.Parse(New DateTime(2100, 12, 31).ToString("yyyy"))
                dropDownYear.Items.Add(New ListItem(i.ToString(), i))

            Next

        End If

        'operations that are performed every time the page is loaded
        initCalendar()

        'operations that are done once (ie when the user first starts using the page (ie when they open the calendar))
        If Not Page.IsPostBack Then

            ' Runs after initCalendar so the drop-downs match the date taken from the query
            ' string, or today's date.
            dropDownYear.SelectedValue = myCalendar.SelectedDate.ToString("yyyy")
            ' The "MM" text is 1-based while the list index is 0-based, so month "03" selects
            ' index 2.
            dropDownMonth.SelectedIndex = Int32.Parse(myCalendar.SelectedDate.ToString("MM")) - 1

        End If

        MyBase.Page_Load(sender, e)
    End Sub


    ''' <summary>
    ''' Runs on every load, including postbacks; a day clicked in a postback is applied by the
    ''' calendar after Page_Load, so this reset does not undo the user's choice.
    ''' </summary>
    Protected Sub initCalendar()
        Dim g As String = Request.QueryString("date")
        Dim formats() As String = {"d", "MM/dd/yyyy", "dd/MM/yyyy"}

        Dim selectedDate As DateTime = DateTime.Now()
        'we want to change the default behaviour of the calendar (initialising to 1/1/0001 if it has no selected date)
        'therefor we should give it the correct initial value
        If g = Nothing OrElse Not DateTime.TryParseExact(g, formats, Threading.Thread.CurrentThread.CurrentCulture, DateTimeStyles.None, selectedDate) Then
            myCalendar.SelectedDate = DateTime.Now()
        Else
            myCalendar.SelectedDate = selectedDate
        End If
    End Sub

    Protected Sub myCalendar_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles myCalendar.SelectionChanged

        Dim qs As String = Request.QueryString("tgtID")
        ' A tgtID containing whitespace or any of < & ' " aborts the request, before the value is
        ' placed into script.
        For Each ch As Char In qs
            If (Char.IsWhiteSpace(ch)) Or ("<&'""".Contains(ch)) Then
                Throw New ArgumentException()
            End If
        Next
        Dim format As String = "d"
        ' "d" is the current culture's short date pattern, so under Hijri the value comes out as
        ' dd/MM/yyyy in Hijri years.
        Dim datestr As String = myCalendar.SelectedDate.ToString(format)
        Dim script As New System.Text.StringBuilder()
        script.Append(String.Format("window.opener.document.getElementById('{0}').value = '{1}';", System.Web.HttpUtility.JavaScriptStringEncode(qs), System.Web.HttpUtility.JavaScriptStringEncode(datestr)))
        script.Append("window.close();")
        Dim str = String.Format("<script>{0}</script>", script.ToString())
        ' Written straight into the response, so the script runs as soon as the browser reaches
        ' it. The popup then closes.
        Response.Write(str)
    End Sub

    ''' <summary>
    ''' Only Arabic culture tags ("ar", "ar-SA", ...) can use Hijri; the final decision is delegated
    ''' to Util.Hijri. Any exception falls through to False.
    ''' </summary>
    Protected Function UsingHijri() As Boolean
        Try
            If Thread.CurrentThread.CurrentCulture.IetfLanguageTag.StartsWith("ar") Then
                Return Util.Hijri.UsingHijri(Page)
            Else
                Return False
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function

    Protected Sub calHijriCalendar_VisibleMonthChanged(ByVal sender As Object, ByVal e As MonthChangedEventArgs) _
            Handles myCalendar.VisibleMonthChanged
    End Sub

    Protected Sub dropDownYear_SelectedIndexChanged(sender As Object, e As EventArgs) Handles dropDownYear.SelectedIndexChanged
        setVisibleDate()
    End Sub

    Protected Sub dropDownMonth_SelectedIndexChanged(sender As Object, e As EventArgs) Handles dropDownMonth.SelectedIndexChanged
        setVisibleDate()
    End Sub

    Protected Sub setVisibleDate()
        ' Builds a day-first string for the first of the chosen month, e.g. index 2 and year
        ' "1445" give "01/03/1445".
        Dim lfDateString As String = String.Format("{0:00}/{1:00}/{2:0000}", 1, dropDownMonth.SelectedIndex + 1, dropDownYear.SelectedValue)
        If UsingHijri() Then
            Dim hijriDate As DateTime = DateTime.MinValue
            ' When Hijri parsing succeeds, its result is used and the Gregorian construction below
            ' is skipped.
            If Util.StringExtensions.TryParseHijriDate(lfDateString, hijriDate) Then
                myCalendar.VisibleDate = hijriDate
                Return
            End If
        End If
        ' Reached for Gregorian pages and whenever Hijri parsing fails; the year and month are
        ' used directly as Gregorian values.
        myCalendar.VisibleDate = New DateTime(Integer.Parse(dropDownYear.SelectedValue), dropDownMonth.SelectedIndex + 1, 1)
    End Sub
End Class
