' Wraps the licensing library's status check and hardware-ID generation. CheckLicense maps the
' current status to a message, which it returns through Msg and also keeps in shared mMessage; it
' returns True only when the status is Licensed. GetValidationCode stores the generated hardware
' ID in a shared field that ValidationCode exposes. DisplayHardwareKey calls it first, so that
' field is filled before the about box opens.
Namespace DrabeVia.Customer.Mgmnt
Public Class clsIntelliLockLicense
    Private Shared gstrValidationCode As String = String.Empty

    Public Shared mMessage As String = String.Empty

    ''' <summary>
    ''' Returns an empty string until GetValidationCode has succeeded at least once.
    ''' </summary>
    Public Shared ReadOnly Property ValidationCode()
        Get
            Return gstrValidationCode
        End Get
    End Property

    Public Function CheckLicense(ByRef Msg As String) As Boolean
        Dim blnOkay As Boolean = False
        ' If the check throws, Msg and mMessage keep their earlier values and the result stays
        ' False.
        Try
            If IntelliLock.Licensing.EvaluationMonitor.SoftwareMonitor.CheckLicenseStatus() = IntelliLock.Licensing.LicenseStatus.Licensed Then
                Msg = "OK"
                mMessage = Msg
                blnOkay = True
            ElseIf IntelliLock.Licensing.EvaluationMonitor.SoftwareMonitor.CheckLicenseStatus() = IntelliLock.Licensing.LicenseStatus.Evaluating Then
                Msg = "Software is evaluating"
                mMessage = Msg
            ElseIf IntelliLock.Licensing.EvaluationMonitor.SoftwareMonitor.CheckLicenseStatus() = IntelliLock.Licensing.LicenseStatus.HardwareNotMatched Then
                Msg = "Software is not licensed."
                mMessage = Msg
            ElseIf IntelliLock.Licensing.EvaluationMonitor.SoftwareMonitor.CheckLicenseStatus() = IntelliLock.Licensing.LicenseStatus.LicenseFileNotFound Then
                Msg = "LicenseKey.txt wasn't found."
                mMessage = Msg
            Else
                Msg = "Invalid license key."
                mMessage = Msg
            End If
        Catch ex As Exception

        End Try

        Return blnOkay

    End Function

    Public Sub DisplayHardwareKey()
        Call GetValidationCode()
        Dim aboutBox As New illAboutBox()
        aboutBox.Show()
    End Sub

    Public Function GetValidationCode() As String
        Dim validationCode As String = String.Empty

        Try
            ' The six flags are passed unchanged to the library's hardware-ID generator.
            gstrValidationCode = IntelliLock.Licensing.HardwareID.GenerateHardwareId(True, True, True, True, False, False)
            validationCode = gstrValidationCode
        Catch ex As Exception

        End Try

        ' Returns the shared field, so after a failure the caller gets the previous code or an
        ' empty string.
        Return gstrValidationCode
    End Function
End Class
End Namespace
