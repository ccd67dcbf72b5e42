Imports Xunit

Public Class CurveClassTests
    ''' <summary>
    ''' NG is Summer from April to October and Winter otherwise, while UL, HU, LSD and HO split into
    ''' the half-years JANJUN and JULDEC.
    ''' </summary>
    <Theory>
    <InlineData("NG", 3, "Winter")>
    <InlineData("NG", 4, "Summer")>
    <InlineData("NG", 10, "Summer")>
    <InlineData("NG", 11, "Winter")>
    <InlineData("UL", 6, "JANJUN")>
    <InlineData("HU", 7, "JULDEC")>
    <InlineData("LSD", 1, "JANJUN")>
    <InlineData("HO", 12, "JULDEC")>
    Public Sub SeasonByCommodity(type As String, month As Integer, expected As String)
        Assert.Equal(expected, CurveClass.CurveClass.season(month, type))
    End Sub

    <Theory>
    <InlineData("NG", 4, 3)>
    <InlineData("UL", 1, 12)>
    <InlineData("HU", 1, 12)>
    <InlineData("LSD", 1, 12)>
    <InlineData("HO", 1, 12)>
    Public Sub SeasonStartMonth(type As String, number As Long, lastMonth As Long)
        ' seasonset gives the month that opens a season and, given False, the month that closes
        ' the one before: 4 and 3 for NG, 1 and 12 for the oil types.
        Assert.Equal(number, CurveClass.CurveClass.seasonset(type))
        Assert.Equal(lastMonth, CurveClass.CurveClass.seasonset(type, False))
    End Sub

    <Theory>
    <InlineData("CL")>
    <InlineData("XX")>
    Public Sub UnsupportedTypesAreRefused(type As String)
        ' Both calls raise a plain Exception with the same message, for CL and for an unknown code
        ' alike.
        Assert.Equal("Options not valid", Assert.Throws(Of Exception)(Function() CurveClass.CurveClass.season(4, type)).Message)
        Assert.Equal("Options not valid", Assert.Throws(Of Exception)(Function() CurveClass.CurveClass.seasonset(type)).Message)
    End Sub
End Class
