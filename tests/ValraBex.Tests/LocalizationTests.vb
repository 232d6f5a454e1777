Imports System.Globalization
Imports System.Threading
Imports DF = ValraBex.Dates.pribenixDateFormats

Public Class LocalizationTests
    Implements IDisposable

    Private ReadOnly Culture As CultureInfo = Thread.CurrentThread.CurrentCulture
    Private ReadOnly UICulture As CultureInfo = Thread.CurrentThread.CurrentUICulture

    Public Sub New()
        TestHost.Sandbox()
        Helper.SoftName = "Localization"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Thread.CurrentThread.CurrentCulture = Culture
        Thread.CurrentThread.CurrentUICulture = UICulture
    End Sub

    <Fact>
    Public Sub V11_SoftwareCultureSetsLanguageCultureDateOrderAndFont()
        WorldLocalization.SetSoftwareCulture("German")
        Dim now As CultureInfo = Thread.CurrentThread.CurrentCulture
        Assert.Equal(("German", "de-DE", "de-DE"), (Helper.MyLang, now.Name, Thread.CurrentThread.CurrentUICulture.Name))
        Assert.Equal(("/", "dd/MM/yyyy", DF.dmy), (now.DateTimeFormat.DateSeparator, now.DateTimeFormat.ShortDatePattern, WorldLocalization.CurrentMyDateFormat))
        Assert.Same(now, Options.SoftCulture)
        Assert.Same(now, WorldLocalization.GetSoftwareCulture())
        Assert.Equal(8.0F, Options.SoftFont.Size)
        Assert.Equal("United Kingdom", WorldLocalization.GetCurrentCountry(WorldLocalization.GetCurrentCountryFormat("UK")))
        Assert.True(WorldLocalization.CompareShortDatePatterns("dd/MM/yyyy", "d/M/yy"))
        Assert.False(WorldLocalization.CompareShortDatePatterns("M/d/yyyy", "d/M/y"))
        WorldLocalization.SetSoftwareCulture("Chinese Traditional")
        Assert.Equal("zh-TW", Thread.CurrentThread.CurrentCulture.Name)
    End Sub

    <Fact>
    Public Sub SetGlobalization_RecordsTheDateOrder_DotsAndDashesBecomeSlashes()
        WorldLocalization.SetGlobalization("USA")
        Assert.Equal(("M/d/yyyy", DF.mdy), (Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern, WorldLocalization.CurrentMyDateFormat))
        WorldLocalization.SetGlobalization("Sweden")
        Assert.Equal(("yyyy/MM/dd", DF.ymd), (Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern, WorldLocalization.CurrentMyDateFormat))
    End Sub

    <Fact>
    Public Sub GetCurrentCountryFormat_IgnoresCase_SearchesUnlistedNames_ElseEnUs()
        Assert.Equal("en-US", WorldLocalization.GetCurrentCountryFormat("usa").Name)
        Assert.Equal("da-DK", WorldLocalization.GetCurrentCountryFormat("Danish").Name)
        Assert.Equal("en-US", WorldLocalization.GetCurrentCountryFormat("Atlantis").Name)
        Assert.Equal("nb-NO", WorldLocalization.GetCurrentCountryFormat("Norway").Name)
    End Sub

    <Fact>
    Public Sub CompareShortDatePatterns_TakesTheCurrentSeparatorForSlash()
        Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
        Assert.True(WorldLocalization.CompareShortDatePatterns("dd.MM.yyyy", "d/M/yy"))
    End Sub

End Class
