''' <summary>
''' Holds string constants naming HR actions, one for hiring and three tied to interview events, for
''' other code to compare against.
''' </summary>
Public Class HRAction
    '---------------------------------------------------------------------------
    ''' <summary>
    ''' Labels del Wizar de Candidatos
    ''' </summary>

#Region " Acciones para el manejo de los objetos "

    Public Const _Hired As String = "Hired"

#End Region

#Region " Acciones asociadas a los eventos "

    Public Const _Interview As String = "Interview"
    Public Const _Cancel As String = "CancelInterview"
    Public Const _InterviewEntry As String = "InterviewEntry"

#End Region

End Class
