Imports System
Imports System.Collections.Generic
Imports System.Web
Imports System.Web.Caching
Imports System.Globalization
Imports System.Security.Claims
Imports Talrarix.MvcControllers
Imports Cybevex.Data
Public Class LogonTracking
  ''' <summary>
  ''' True only when the cached logon time for this user is newer than this session's Timestamp
  ''' claim. A missing claim, the listed addresses and guests never count.
  ''' </summary>
  Public Shared Function IsDuplicate() As Boolean
    Dim d As Claim = ClaimsPrincipal.Current.FindFirst("Timestamp")
    If d IsNot Nothing AndAlso Not String.IsNullOrEmpty(d.Value) Then

      Dim key As Guid = UserSettings.UserGuid
      Dim cacheValue = HttpContext.Current.Cache(key.ToString())

      'Performance testing IP
      If HttpContext.Current.Request.UserHostAddress = "203.0.113.10" OrElse
             HttpContext.Current.Request.UserHostAddress = "127.0.0.1" OrElse
           HttpContext.Current.Request.UserHostAddress = "::1" Then
        Return False
      ElseIf UserSettings.IsGuest = True Then
        Return False
      End If

      ' The claim must parse as an invariant-culture date, or Date.Parse throws.
      Dim oldValue = Date.Parse(d.Value, CultureInfo.InvariantCulture)

      ' Entries expire five minutes after being added, so the next request after that counts as a
      ' first logon.
      If cacheValue Is Nothing Then
        'No existing cached logons: first logon. Add to cache.
        HttpContext.Current.Cache.Add(key.ToString(), oldValue, Nothing, Date.UtcNow.AddMinutes(5), TimeSpan.Zero, CacheItemPriority.Low, Nothing)
        Return False
      ElseIf CDate(cacheValue) = oldValue Then
        'Existing cached logon with same timestamp: same session. Dont add to cache.
        Return False
      ElseIf CDate(cacheValue) < oldValue Then
        'Existing cached logon with older timestamp: new session. Replace in cache.
        HttpContext.Current.Cache.Remove(key.ToString())
        ' Cache.Add leaves an existing key untouched, hence the Remove just before it.
        HttpContext.Current.Cache.Add(key.ToString(), oldValue, Nothing, Date.UtcNow.AddMinutes(5), TimeSpan.Zero, CacheItemPriority.Low, Nothing)
        Return False
      Else
        'Existing cached logon with newer timestamp: duplicate logon! This session should be logged off.
        Return True
      End If
    End If

    Return False
  End Function

End Class
