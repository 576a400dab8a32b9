''' <summary>
''' Holds compile-time feature switches and trial expiry state, where an end time already reached
''' forces isTimeExpired to True.
''' </summary>
Public Class AppSettings
    Public Const useOnshape As Boolean = True
    Public Const showOnshapeServerOption As Boolean = True
    Public Const useTrialTestConfig As Boolean = False

    Public Shared trialEndTime As DateTime? = Nothing
    Public Shared isInProcess As Boolean = False

    Private Shared _isTimeExpired As Boolean = False

    Public Shared Property isTimeExpired As Boolean
        Get
            ' With no end time the stored flag decides; once Now reaches the end time the result
            ' is True whatever the flag, and the setter cannot change that.
            If trialEndTime Is Nothing Then Return _isTimeExpired
            If Now.CompareTo(trialEndTime) >= 0 Then Return True
            If _isTimeExpired Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            _isTimeExpired = value
        End Set
    End Property
End Class
