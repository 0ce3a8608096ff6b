' Builds a currency list from the cultures known to .NET, leaving out neutral cultures and the
' invariant culture. A first pass gives one entry per culture, named by its local symbol and
' display name and carrying its currency patterns. A second pass adds one entry per distinct ISO
' code, with fixed patterns 2 and 9.
Imports System.Globalization
Imports System.Web.Http
Imports Talrarix.Model.Apis

<DesignPermissions>
Public Class CurrencySymbolsController
    Inherits ApiController

    Private Const INVARIANT_CULTURE As Integer = &H7F

    Public Function [Get]() As List(Of CurrencySymbol)
        Dim a = CultureInfo.GetCultures(CultureTypes.AllCultures) _
            .Where(Function(c) Not c.IsNeutralCulture And Not c.LCID = INVARIANT_CULTURE) _
            .Select(Function(culture)
                        Try
                            ' Cultures for which a RegionInfo cannot be built throw here; they are
                            ' dropped by returning Nothing and filtering it out.
                            Return New With {.Region = New RegionInfo(culture.LCID), .Cult = culture}
                        Catch
                            Return Nothing
                        End Try
                    End Function) _
            .Where(Function(ri) ri IsNot Nothing) _
            .OrderBy(Function(x) x.Region.CurrencySymbol).ToList()
        Dim l = a.Select(Function(x) New CurrencySymbol With {.Name = x.Region.CurrencySymbol & " " & x.Cult.DisplayName, .Value = x.Cult.Name, .Symbol = x.Region.CurrencySymbol, .PositivePattern = x.Cult.NumberFormat.CurrencyPositivePattern, .NegativePattern = x.Cult.NumberFormat.CurrencyNegativePattern}).ToList()

        ' rList refers to the same list as l, so the ISO entries added through it follow the
        ' symbol-sorted culture entries in what is returned.
        Dim rList As List(Of CurrencySymbol) = l

        Dim s = CultureInfo.GetCultures(CultureTypes.AllCultures) _
            .Where(Function(c) Not c.IsNeutralCulture And Not c.LCID = INVARIANT_CULTURE) _
            .Select(Function(culture)
                        Try
                            Return New RegionInfo(culture.LCID)
                        Catch
                            Return Nothing
                        End Try
                    End Function) _
            .Where(Function(ri) ri IsNot Nothing) _
            .OrderBy(Function(ri) ri.ISOCurrencySymbol) _
            .GroupBy(Function(ri) ri.ISOCurrencySymbol).ToList()
        rList.AddRange(s.Select(Function(x) New CurrencySymbol With {.Name = x.Key, .Value = x.Key, .Symbol = x.Key, .PositivePattern = 2, .NegativePattern = 9}).ToList())

        Return l
    End Function
End Class
