' Declares only data types and no logic: two enums with fixed integer codes and six structures
' whose public fields group company settings, company details, ledger name and address data,
' server login details, and pairs of matching names or voucher types.
Imports Microsoft.Win32
Imports System.Net.Http
Imports System.Security.Cryptography

Partial Module Functions

    ''' <summary>
    ''' Both members have explicit values, so SUBTRACT converts to 0 and Add to 1 whenever either is
    ''' stored or compared as an integer.
    ''' </summary>
    Public Enum BS_Type
        SUBTRACT = 0
        Add = 1
    End Enum

    ''' <summary>
    ''' The members are listed in descending order, but each conversion uses its explicit value
    ''' rather than its position, so CInt(Item_Request) gives 1 and CInt(Voucher_Request) gives 2.
    ''' </summary>
    Public Enum TallyRequestType
        Voucher_Request = 2
        Item_Request = 1
        Account_Resquest = 0
    End Enum

    ''' <summary>
    ''' This is a Structure, so a new instance starts with both names set to Nothing until it is
    ''' filled.
    ''' </summary>
    Public Structure udtChangedNameMap
        Public TallyName As String
        Public BusyName As String
    End Structure

    ''' <summary>
    ''' This is a value type, so each assignment copies every field; unset Strings are Nothing,
    ''' unset Booleans are False and CurFY is DateTime.MinValue.
    ''' </summary>
    Public Structure udtCompConfig
        Public DateType As Integer
        Public CompName As String
        Public Country As Integer
        Public CountryName As String
        Public State As Integer
        Public StateName As String
        Public TimeFormat As Integer
        Public MillionsFormat As Boolean
        Public CallSalePurcAsSupply As Boolean
        Public MultiplePriceList As Boolean
        Public MaintainMRPwithBatch As Boolean
        Public MaintainSalesPricewithBatch As Boolean
        Public MaintainNarrationWithBatch As Boolean
        Public MultiplePriceListForPurc As Boolean
        Public CurFY As DateTime
        Public DateSeperator As String
        Public DecimalChar As String
        Public SalesTaxType As Integer
    End Structure

    ''' <summary>
    ''' CompanyDataSL is itself a structure, so copying a udtCompInfo also copies its nested
    ''' udtSLData fields.
    ''' </summary>
    Public Structure udtCompInfo
        Public CompName As String
        Public PrintName As String
        Public ShortName As String
        Public Address1 As String
        Public Address2 As String
        Public Address3 As String
        Public Address4 As String
        Public TelNo As String
        Public Fax As String
        Public Email As String
        Public ITPAN As String
        Public ITWard As String
        Public BegFY As DateTime
        Public CurFY As DateTime
        Public BooksStart As DateTime
        Public DateType As Integer
        Public CINNo As String
        Public DontShowStepsToGST As Boolean
        Public DontShowGSTHelpContents As Boolean
        Public CompanyDataSL As udtSLData
        Public IndustryType As Integer
        Public NatureOfWork As Integer
        Public CompAccountant As String
        Public CompAccountantEmailID As String
        Public CompAccountantMobileNo As String
        Public CompCA As String
        Public CompCAEmailID As String
        Public CompCAMobileNo As String
        Public City As String
        Public PINCode As String
        Public UdyamNo As String
    End Structure

    Public Structure udtSLData
        Public Name As String
        Public [Alias] As String
        Public PrintName As String
        Public Address1 As String
        Public Address2 As String
        Public Address3 As String
        Public Address4 As String
        Public tmpName As String
    End Structure

    ''' <summary>
    ''' Port is 0 until it is assigned.
    ''' </summary>
    Public Structure udtServerInfo
        Public ServerName As String
        Public UserName As String
        Public Password As String
        Public Port As Integer
    End Structure

    ''' <summary>
    ''' BusyVchType is an Integer code, while the other four fields are names held as strings.
    ''' </summary>
    Public Structure udtVchType
        Public TallyVchType As String
        Public ReservedName As String
        Public ParentName As String
        Public RootVchType As String
        Public BusyVchType As Integer
    End Structure

End Module
