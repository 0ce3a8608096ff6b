Imports System.Collections.Generic
Imports System.Linq
Imports System.Threading
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Markup
Imports System.Security.Permissions
Imports System.Web.Mvc
Imports System.Web.UI
Imports Microsoft.Practices.ServiceLocation
''' <summary>
''' SpellCheckHelper wraps the functionality to invoke a WPF Textbox to expose the spellcheck functionality
''' </summary>
''' <remarks>Because of STA requirements, a new Thread is used to run the necessary code</remarks>
Public Class SpellCheckHelper

  ''' <summary>
  ''' This state is shared between the caller and the worker thread, so two checks on one instance
  ''' at once would share it.
  ''' </summary>
  Private m_Text As String
  ''' <summary>
  ''' Keys are misspelled words; a word that occurs again keeps one entry. Each call starts a new
  ''' dictionary, so a call answers the words of its own text only.
  ''' </summary>
  Private m_Results As New Dictionary(Of String, String())
  Private m_LastException As Exception = Nothing

  ''' <summary>
  ''' Returns a Dictionary(Of String, String()) of word and list of suggetions on that word from a Textbox
  ''' </summary>
  ''' <param name="text">String containing the text to check</param>
  Public Function CheckWords(ByVal text As String) As Dictionary(Of String, String())
    m_Text = text
    m_Results = New Dictionary(Of String, String())
    RunAction()
    Return m_Results
  End Function

  Private Sub RunAction()
    ' Schedule a background thread that calls <delegate>
    ' as an STA thread
    Dim action As New Thread(New ThreadStart(AddressOf DoSpellCheck))
    ' WPF controls need a single-threaded apartment.
    action.SetApartmentState(ApartmentState.STA)
    ' Copy culture info from calling thread to new thread
    action.CurrentCulture = Thread.CurrentThread.CurrentCulture
    ' The worker picks its dictionary language from CurrentUICulture, so the request's cultures
    ' must be copied before Start.
    action.CurrentUICulture = Thread.CurrentThread.CurrentUICulture

    ' Start thread and wait until it completes
    action.Start()
    ' Wait for the thread to finish
    action.Join()
    ' Worker exceptions cannot reach the caller directly. They are stored, rethrown here after
    ' Join, and cleared so a later call does not rethrow them.
    If Not m_LastException Is Nothing Then
      Dim exceptionTemp As Exception = m_LastException
      m_LastException = Nothing
      Throw exceptionTemp
    End If
  End Sub

  Private Sub DoSpellCheck()
    Try
#Disable Warning CA1303 ' Do not pass literals as localized parameters
      Dim wpfControl As New TextBox()
      Dim IETFLanguageTag = Thread.CurrentThread.CurrentUICulture.IetfLanguageTag
      ' A neutral "en" tag is mapped to the British dictionary.
      If IETFLanguageTag = "en" Then IETFLanguageTag = "en-GB"
      wpfControl.AcceptsReturn = True
      wpfControl.AcceptsTab = True
      wpfControl.Language = XmlLanguage.GetLanguage(IETFLanguageTag)
      wpfControl.SpellCheck.IsEnabled = True

      ' An empty or missing setting adds no custom dictionary.
      If Not String.IsNullOrEmpty(ServiceLocator.Current.GetInstance(Of Microsoft.Extensions.Configuration.IConfigurationRoot)()("AppSettings:CustomDictionary")) Then wpfControl.SpellCheck.CustomDictionaries.Add(New Uri(ServiceLocator.Current.GetInstance(Of Microsoft.Extensions.Configuration.IConfigurationRoot)()("AppSettings:CustomDictionary")))

      wpfControl.Text = m_Text

      Dim currentIndex As Integer = 0
      ' The search returns -1 when no errors remain. The helper assigns and tests in one
      ' expression.
      While (InlineAssignHelper(currentIndex, wpfControl.GetNextSpellingErrorCharacterIndex(currentIndex, LogicalDirection.Forward))) <> -1
        Dim misspelledWord As String = wpfControl.Text.Substring(currentIndex, wpfControl.GetSpellingErrorLength(currentIndex))
        m_Results(misspelledWord) = wpfControl.GetSpellingError(currentIndex).Suggestions.ToArray()
        ' Moves past the word so the next search starts after it.
        currentIndex += misspelledWord.Length
      End While
#Enable Warning CA1303 ' Do not pass literals as localized parameters
    Catch ex As Exception
      m_LastException = ex
    End Try
  End Sub

  Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
    target = value
    Return value
  End Function
End Class
