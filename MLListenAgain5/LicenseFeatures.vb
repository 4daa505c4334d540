' Carries license state, product type and log allowances as a serializable data contract.
Imports System.Runtime.Serialization


<DataContract()> _
Public Class LicenseFeatures


    <DataMember()> _
Public LicenseState As Integer

    <DataMember()> _
    Public ProductType As ProductTypeEnum

    ''' <summary>
    ''' Byte limits each allowance to 0 through 255.
    ''' </summary>
    <DataMember()> _
    Public AllowedDeviceLogs As Byte

    <DataMember()> _
    Public AllowedNetLogs As Byte
End Class
