' Stand-in for the maker's GARTENIA.Strings library, written from its callers in src/.
Imports System.Collections.Generic
Imports System.IO
Imports System.Xml.Linq

''' <summary>
''' A table of texts, one per key and language, read from an XML file of the form
''' &lt;Strings&gt;&lt;String Key="Nation_01"&gt;&lt;DE&gt;Österreich&lt;/DE&gt;&lt;EN&gt;Austria&lt;/EN&gt;&lt;/String&gt;...&lt;/Strings&gt;.
''' Where no file of the given name exists, the embedded resource of that name is read from
''' the loaded assemblies. Load errors leave the table empty; the constructor never throws.
''' </summary>
Public Class Strings

  ' key -> (language -> text); both lookups ignore case
  Private ReadOnly moTable As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
  Private ReadOnly msFileName As String
  Private msLanguage As String = "DE"

  ''' <summary>Loads the table from FileName with the default language "DE".</summary>
  Public Sub New(ByVal FileName As String)
    Me.New(FileName, "DE")
  End Sub

  ''' <summary>Loads the table from FileName with the language given.</summary>
  Public Sub New(ByVal FileName As String, ByVal Language As String)
    msFileName = FileName
    Me.Language = Language
    Try
      Load()
    Catch ex As Exception
      moTable.Clear()
    End Try
  End Sub

  ''' <summary>The language of the texts GetString returns, e.g. "DE" or "EN".</summary>
  Public Property Language() As String
    Get
      Return msLanguage
    End Get
    Set(ByVal Value As String)
      If String.IsNullOrEmpty(Value) Then
        msLanguage = "DE"
      Else
        msLanguage = Value
      End If
    End Set
  End Property

  ''' <summary>The file or resource name the table was loaded from.</summary>
  Public ReadOnly Property FileName() As String
    Get
      Return msFileName
    End Get
  End Property

  ''' <summary>
  ''' Returns the text of Key in the current language, with {0}, {1}... replaced by Args where
  ''' given; Nothing where the table lacks the key or has no text for the language.
  ''' </summary>
  Public Function GetString(ByVal Key As String, ByVal ParamArray Args() As String) As String
    Dim oTexts As Dictionary(Of String, String) = Nothing
    If Not moTable.TryGetValue(Key, oTexts) Then Return Nothing
    Dim sText As String = Nothing
    If Not oTexts.TryGetValue(msLanguage, sText) Then Return Nothing
    If Args IsNot Nothing AndAlso Args.Length > 0 Then
      sText = String.Format(sText, Args)
    End If
    Return sText
  End Function

  ' Reads the XML from the file, or else from the embedded resource of that name.
  Private Sub Load()
    If String.IsNullOrEmpty(msFileName) Then Return
    Dim oDoc As XDocument = Nothing
    If File.Exists(msFileName) Then
      oDoc = XDocument.Load(msFileName)
    Else
      For Each oAssembly As Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies()
        If oAssembly.IsDynamic Then Continue For
        Dim oStream As Stream = oAssembly.GetManifestResourceStream(msFileName)
        If oStream IsNot Nothing Then
          Using oStream
            oDoc = XDocument.Load(oStream)
          End Using
          Exit For
        End If
      Next
    End If
    If oDoc Is Nothing OrElse oDoc.Root Is Nothing Then Return

    For Each oString As XElement In oDoc.Root.Elements("String")
      Dim oKey As XAttribute = oString.Attribute("Key")
      If oKey Is Nothing Then Continue For
      Dim oTexts As Dictionary(Of String, String) = Nothing
      If Not moTable.TryGetValue(oKey.Value, oTexts) Then
        oTexts = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        moTable(oKey.Value) = oTexts
      End If
      For Each oText As XElement In oString.Elements()
        oTexts(oText.Name.LocalName) = oText.Value
      Next
    Next
  End Sub

End Class
