' Carries a license's state, product type and allowed log counts as a serializable data contract.
Imports System.Runtime.Serialization

<DataContract()>
Public Class LicenseFeatures

    <DataMember()> Public LicenseState As Integer

    <DataMember()> Public ProductType As ProductTypeEnum

    ''' <summary>
    ''' Byte limits each allowed count to 0 through 255.
    ''' </summary>
    <DataMember()> Public AllowedDeviceLogs As Byte

    <DataMember()> Public AllowedNetLogs As Byte


End Class
