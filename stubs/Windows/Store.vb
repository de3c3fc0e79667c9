' Stands in for the Windows Runtime types Windows.Services.Store.StoreContext, StoreAppLicense,
' StoreProductResult and StoreProduct. There is no Store on this machine, so it answers as for an
' app nobody paid for: the licence is neither active nor trial, and there is no product. Only a
' test's call to StoreContext.SetTestLicense gives another licence.
Imports System.Threading.Tasks

Namespace Windows.Services.Store

    Public NotInheritable Class StoreContext

        Private Shared license As New StoreAppLicense(False, False, Nothing)

        ''' <summary>
        ''' Never raised here: no Store changes the licence on this machine.
        ''' </summary>
        Public Event OfflineLicensesChanged(sender As StoreContext, args As Object)

        Private Sub New()
        End Sub

        Public Shared Function GetDefault() As StoreContext
            Return New StoreContext()
        End Function

        Public Function GetAppLicenseAsync() As Task(Of StoreAppLicense)
            Return Task.FromResult(license)
        End Function

        ''' <summary>
        ''' Always a result with no product: this machine has no Store listing for the app.
        ''' </summary>
        Public Function GetStoreProductForCurrentAppAsync() As Task(Of StoreProductResult)
            Return Task.FromResult(New StoreProductResult())
        End Function

        ''' <summary>
        ''' For tests only: the licence GetAppLicenseAsync hands out from now on, in this process.
        ''' SetTestLicense(False, False, Nothing) gives back the unpaid answer.
        ''' </summary>
        Public Shared Sub SetTestLicense(isActive As Boolean, isTrial As Boolean, expirationDate As DateTimeOffset)
            license = New StoreAppLicense(isActive, isTrial, expirationDate)
        End Sub

    End Class

    Public NotInheritable Class StoreAppLicense

        Friend Sub New(isActive As Boolean, isTrial As Boolean, expirationDate As DateTimeOffset)
            Me.IsActive = isActive
            Me.IsTrial = isTrial
            Me.ExpirationDate = expirationDate
        End Sub

        Public ReadOnly Property IsActive As Boolean
        Public ReadOnly Property IsTrial As Boolean
        Public ReadOnly Property ExpirationDate As DateTimeOffset

    End Class

    Public NotInheritable Class StoreProductResult

        Friend Sub New()
        End Sub

        ''' <summary>
        ''' Nothing: no product is listed for the app here.
        ''' </summary>
        Public ReadOnly Property Product As StoreProduct

    End Class

    Public NotInheritable Class StoreProduct

        Private Sub New()
        End Sub

        Public ReadOnly Property LinkUri As Uri
        Public ReadOnly Property StoreId As String

    End Class

End Namespace
