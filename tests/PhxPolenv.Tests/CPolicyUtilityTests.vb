Imports System.Globalization
Imports System.Threading
Imports PhxPolenv

Public Class CPolicyUtilityTests
    <Fact>
    Public Sub AL3DatesAreReadMonthBeforeDayUnderADayFirstCulture()
        Dim clsCulture As CultureInfo = Thread.CurrentThread.CurrentCulture
        ' en-GB reads dates day first, so the expected values prove the parsers read AL3 dates
        ' month before day whatever the thread culture.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-GB")
        Try
            Assert.Equal(#2/13/2024#, CPolicyUtility.Al3DateToDate("20240213"))
            ' Six digits are read as yyMMdd, so 240304 is 4 March 2024.
            Assert.Equal(#3/4/2024#, CPolicyUtility.Al3DateToDate("240304"))
            Assert.Equal(#2/13/2024#, CPolicyImportLogic.StringToDate("20240213"))
            Assert.Equal(#3/4/2024#, CPolicyImportLogic.StringToDate("240304"))
        Finally
            Thread.CurrentThread.CurrentCulture = clsCulture
        End Try
    End Sub
End Class
