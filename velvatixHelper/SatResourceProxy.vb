Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Threading

''' <summary>
''' Texts and images of the user interface. A text is looked up in the user vocabulary (the
''' translations that VOCA keeps in ClientContext("_Vocabulary_") plus those added at run time);
''' without a translation the key itself is returned. No satellite resources ship, so images are
''' blank placeholders.
''' </summary>
Public Module SatResourceProxy

    Private _vocabulary As Dictionary(Of String, String)
    Private ReadOnly _lock As New Object

    <Extension>
    Public Function ResStr(key As String) As String
        If key Is Nothing Then Return ""
        Dim t As String = Nothing
        If UserVocabulary.TryGetValue(key, t) AndAlso Not String.IsNullOrEmpty(t) Then Return t
        Return key
    End Function

    Public ReadOnly Property UserVocabulary As Dictionary(Of String, String)
        Get
            SyncLock _lock
                If _vocabulary Is Nothing Then
                    Dim source = TryCast(Csla.ApplicationContext.ClientContext("_Vocabulary_"), Dictionary(Of String, String))
                    _vocabulary = If(source Is Nothing, New Dictionary(Of String, String), New Dictionary(Of String, String)(source))
                End If
                Return _vocabulary
            End SyncLock
        End Get
    End Property

    ''' <summary>Drops the cached vocabulary; the next lookup reloads it from the context.</summary>
    Public Sub InvalidateCache()
        SyncLock _lock
            _vocabulary = Nothing
        End SyncLock
    End Sub

    ''' <summary>Switches the user-interface culture ("en", "vi", "ru").</summary>
    Public Sub ForceCulture(culture As String)
        Thread.CurrentThread.CurrentUICulture = New CultureInfo(culture)
        InvalidateCache()
    End Sub

    ''' <summary>The built-in translations of a culture: none ship with this build.</summary>
    Public Function GetLocalizationDictionary(culture As String) As Dictionary(Of String, String)
        Return New Dictionary(Of String, String)
    End Function

    Public Function ResImg(name As String, Optional size As Object = Nothing) As Image
        Return New Bitmap(16, 16)
    End Function

    Public Function ResImgOrEmpty(name As String) As Image
        Return ResImg(name)
    End Function

    <Extension>
    Public Function ResIco(name As String) As Icon
        Using bmp As New Bitmap(16, 16)
            Return Icon.FromHandle(bmp.GetHicon)
        End Using
    End Function

End Module
