' Keeps wizard state in the HTTP session as two concurrent dictionaries keyed by log guid, stored
' under "Wizards" and "WizardActivity": one holds each WizardSession, the other the UTC time it
' was last touched. SetWizardSession creates both together, so the other methods assume
' "WizardActivity" exists whenever "Wizards" does. Each get, set and remove calls
' UpdateWizardActivity, which refreshes the given guid's timestamp and evicts other wizards idle
' longer than the session timeout. The class also reads the assembly file version and picks a
' username label.
Imports System.Diagnostics
Imports System.Reflection
Imports System.Web
Imports Cybevex.QAWizard
Imports Cybevex.Controller
Imports Talrarix.MvcControllers
Imports System.Collections.Concurrent
Public Class General

  Public Shared Function GetWizardSession(session As HttpSessionStateBase, logGuidString As String) As WizardSession
    ' Nothing has been stored in this session yet, so there is no dictionary to search.
    If session("Wizards") Is Nothing Then Return Nothing

    Dim logGuid As Guid
    ' A string that is not a valid guid returns Nothing instead of throwing.
    If Guid.TryParse(logGuidString, logGuid) = False Then
      Return Nothing
    End If

    Dim cache = DirectCast(session("Wizards"), ConcurrentDictionary(Of Guid, WizardSession))
    ' Runs before the lookup and refreshes the requested guid first, so this call cannot evict the
    ' wizard it is about to return.
    UpdateWizardActivity(session, logGuid)

    If cache.ContainsKey(logGuid) Then
      Return cache.Item(logGuid)
    Else
      Return Nothing
    End If
  End Function

  Public Shared Sub SetWizardSession(session As HttpSessionStateBase, logGuid As Guid, wiz As WizardSession)
    Dim cache As ConcurrentDictionary(Of Guid, WizardSession)
    Dim activityCache As ConcurrentDictionary(Of Guid, Date)
    If session("Wizards") Is Nothing Then
      cache = New ConcurrentDictionary(Of Guid, WizardSession)
      activityCache = New ConcurrentDictionary(Of Guid, Date)
      session("Wizards") = cache
      session("WizardActivity") = activityCache
    Else
      cache = DirectCast(session("Wizards"), ConcurrentDictionary(Of Guid, WizardSession))
      activityCache = DirectCast(session("WizardActivity"), ConcurrentDictionary(Of Guid, Date))
    End If

    ' A second set with the same guid replaces the earlier wizard.
    cache.AddOrUpdate(logGuid, wiz, Function(key, oldValue) wiz)
    activityCache.AddOrUpdate(logGuid, Date.UtcNow, Function(key, oldValue) Date.UtcNow)
    UpdateWizardActivity(session, logGuid)
  End Sub

  Public Shared Sub RemoveWizardSession(session As HttpSessionStateBase, logGuid As Guid)
    DoWizardSessionRemoval(session, logGuid)
    ' With Guid.Empty as the current guid, the call refreshes nothing unless an entry uses the
    ' empty guid, so it mainly sweeps out expired wizards.
    UpdateWizardActivity(session, Guid.Empty)
  End Sub

  Public Shared Sub UpdateWizardActivity(session As HttpSessionStateBase, currentLogGuid As Guid)
    Try
      If session("Wizards") Is Nothing Then Return

      Dim activityCache = DirectCast(session("WizardActivity"), ConcurrentDictionary(Of Guid, Date))

      ' Each Keys call takes a fresh snapshot of the keys. Example: Timeout is 20 and an entry was
      ' last touched 25 minutes ago, so 25 > 20 and it is removed.
      For i As Integer = activityCache.Keys.Count To 1 Step -1
        Dim key = activityCache.Keys(i - 1)
        If key = currentLogGuid Then
          activityCache(key) = Date.UtcNow
        ElseIf activityCache(key).AddMinutes(session.Timeout) < Date.UtcNow Then
          DoWizardSessionRemoval(session, key)
        End If
      Next
    Catch ex As Exception
      ' Do not throw error if looping stops
    End Try
  End Sub

  Private Shared Sub DoWizardSessionRemoval(session As HttpSessionStateBase, logGuid As Guid)
    If session("Wizards") IsNot Nothing Then
      Dim cache = DirectCast(session("Wizards"), ConcurrentDictionary(Of Guid, WizardSession))
      If cache.ContainsKey(logGuid) Then
        ' The value TryRemove hands back is discarded; the new WizardSession only fills its ByRef
        ' slot.
        cache.TryRemove(logGuid, New WizardSession)
        Dim activityCache = DirectCast(session("WizardActivity"), ConcurrentDictionary(Of Guid, Date))
        activityCache.TryRemove(logGuid, Nothing)
      End If
    End If
  End Sub

  Public Shared ReadOnly Property GetVersion As String
    Get
      ' Reads FileVersion from the version resource of the executing assembly's file on disk.
      Dim app_Version = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly.Location).FileVersion
      Return app_Version
    End Get
  End Property

  Public Shared Function GetUsernameText() As String
    Dim output As String = ""

    output = GlobalOptionsController.GetUsernameText(False)
    ' Falls back to the resource label when the options give a null or empty string.
    output = IIf(String.IsNullOrEmpty(output), Resources.Strings.Username, output)

    Return output
  End Function

End Class
