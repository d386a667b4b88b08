' Reads, validates and stores a license key held in the tbl_SystemSettings row with RecNum 1, and
' counts current shifts and active staff. CheckLicenseKey takes either a key to test or the stored
' one loaded by GetLicenseKey, and passes it through utils1.SimpleEncryptDecrypt. It parses a
' 25-character result into LicenseMode, MaxUsers and LicenseType, accepting the key only when its
' last four characters equal a checksum of the first 21. SetLicenseKey runs that check before
' writing the key. ConnectionString must be set before any database call, since every query uses
' it.
Imports Microsoft.ApplicationBlocks.Data

Public Class ApplicationLicense
	Private strLicenseKey As String
	Private strLicenseMode As String
	Private strLicenseType As String
	Private intMaxUsers As Integer
	Private strSQL As String
	Private strConnectionString As String


#Region " Properties "
	Public Property ConnectionString() As String
		Get
			Return strConnectionString
		End Get
		Set(ByVal Value As String)
			strConnectionString = Value
		End Set
	End Property

	Public Property MaxUsers() As Integer
		Get
			Return intMaxUsers
		End Get
		Set(ByVal Value As Integer)
			intMaxUsers = Value
		End Set
	End Property

	Public Property LicenseKey() As String
		Get
			Return strLicenseKey
		End Get
		Set(ByVal Value As String)
			strLicenseKey = Value
		End Set
	End Property

	Public Property LicenseMode() As String
		Get
			Return strLicenseMode
		End Get
		Set(ByVal Value As String)
			strLicenseMode = Value
		End Set
	End Property
	Public Property LicenseType() As String
		Get
			Return strLicenseType
		End Get
		Set(ByVal Value As String)
			strLicenseType = Value
		End Set
	End Property

#End Region

#Region " Methods "

	''' <summary>
	''' The result reflects only the key check; neither the update's row count nor any exception it
	''' raises changes it.
	''' </summary>
	Public Function SetLicenseKey(ByVal strNewKey As String) As Boolean
		Dim blnGoodKey As Boolean
		Dim intNumRecs As Integer = 0

		blnGoodKey = CheckLicenseKey(strNewKey)
		If blnGoodKey Then
			SetLicenseKey = True
			Try
				strSQL = "UPDATE tbl_SystemSettings SET LicenseKey = @LicenseKey WHERE RecNum = 1"
				Dim prmKey As New SqlClient.SqlParameter("@LicenseKey", SqlDbType.VarChar)
				prmKey.Value = strNewKey & ""
				intNumRecs = SqlHelper.ExecuteNonQuery(strConnectionString, CommandType.Text, strSQL, prmKey)
			Catch ex As Exception
			End Try
		Else
			SetLicenseKey = False
		End If

	End Function

	Public Function CheckLicenseKey(Optional ByVal strKeyToCheck As String = "") As Boolean
		Dim tmpCode As Integer
		Dim CheckCode As Integer
		Dim Valid1 As Integer = 15
		Dim objUtil As New utils1
		Dim strCheck As String

		CheckLicenseKey = False

		' A key passed in replaces strLicenseKey even if it then fails, so LicenseKey afterwards
		' holds the last key tested.
		If strKeyToCheck <> "" Then						'This was passed in for validation
			strLicenseKey = strKeyToCheck				'Assign passed in key as LicenseKey
		Else
			If Not GetLicenseKey() Then Return False	'Get Current Key
		End If

		Dim Temp As String = objUtil.SimpleEncryptDecrypt(strLicenseKey, Valid1, 2)

		' Cleared first, so a transformed key that is not 25 characters leaves mode and type empty
		' and MaxUsers at 0.
		strLicenseMode = ""		'Clear out current values
		strLicenseType = ""
		intMaxUsers = 0

		' Characters 5 to 10 and 16 to 21 are read into strCode and strCheck, 11 to 15 hold the
		' description, and 22 to 25 hold the checksum. For example, a description of "a050b" gives
		' mode "A", MaxUsers 50 and type "B"; its fourth character is not read.
		If Temp.Length = 25 Then
			Dim strCode As String = Mid(Temp, 5, 6)
			strCheck = Mid(Temp, 16, 6)
			Dim Description As String = Mid(Temp, 11, 5)
			strLicenseMode = Mid(Description, 1, 1).ToUpper		'Get License Mode from Key
			Dim strUserCount As String = Mid(Description, 2, 3)	'Get Maxium Users from Key
			If IsNumeric(strUserCount) Then
				intMaxUsers = CInt(strUserCount)				'Put numeric value in intMaxUsers
			Else
				intMaxUsers = 0									'If incorrect, set to 0
			End If
			strLicenseType = Mid(Description, 5, 1).ToUpper	'Get License Type from Key

			Dim strCheckSum As String = Mid(Temp, 22, 4)		'Get Checksum from Key
			' The checksum covers characters 1 to 21, which is everything except the four checksum
			' characters.
			CheckCode = objUtil.CalcCheckSum(Mid(Temp, 1, Len(Temp) - 4))
			' A non-numeric checksum field ends with the default False, while the parsed mode,
			' type and user count stay set.
			If IsNumeric(strCheckSum) Then
				' On a mismatch only MaxUsers is reset; mode and type keep their parsed values.
				If CInt(strCheckSum) <> CheckCode Then
					intMaxUsers = 0
					Return False
				Else
					Return True
				End If
			End If
		End If
	End Function

	''' <summary>
	''' Counts shifts with IsCurrent = 1. Returns -1 if the query throws, and 0 if no row is read.
	''' </summary>
	Public Function Get_ShiftCount() As Integer
		Dim intShiftCount As Integer

		Try
			strSQL = "SELECT COUNT(pkShiftID) AS NumRec FROM tbl_VERSLocationShift WHERE IsCurrent = 1"
			Dim dtrShiftCount As SqlClient.SqlDataReader = SqlHelper.ExecuteReader(strConnectionString, CommandType.Text, strSQL)
			If dtrShiftCount.Read Then
				intShiftCount = CInt(dtrShiftCount("NumRec"))
			End If
			dtrShiftCount.Close()
			dtrShiftCount = Nothing
		Catch ex As Exception
			intShiftCount = -1
		End Try

		Return intShiftCount

	End Function

	''' <summary>
	''' Staff with Archive NULL count as active. Returns -1 when the query fails.
	''' </summary>
	Public Function Get_StaffCount() As Integer
		Dim intStaff As Integer

		Try
			strSQL = "SELECT COUNT(pkStaffID) AS NumRec FROM tbl_VERSStaffMember WHERE Archive = 0 OR Archive IS NULL"
			Dim dtrStaffCount As SqlClient.SqlDataReader = SqlHelper.ExecuteReader(strConnectionString, CommandType.Text, strSQL)
			If dtrStaffCount.Read Then
				intStaff = CInt(dtrStaffCount("NumRec"))
			End If
			dtrStaffCount.Close()
			dtrStaffCount = Nothing
		Catch ex As Exception
			intStaff = -1
		End Try

		Return intStaff

	End Function

	''' <summary>
	''' Returns False and leaves LicenseKey empty when the row is missing, its key is NULL, or the
	''' query throws; otherwise LicenseKey holds the stored value.
	''' </summary>
	Public Function GetLicenseKey() As Boolean
		Dim blnSuccess As Boolean = False
		Dim strKey As String = ""

		Try
			strSQL = "SELECT LicenseKey FROM tbl_SystemSettings WHERE RecNum = 1"
			Dim dtrKey As SqlClient.SqlDataReader = SqlHelper.ExecuteReader(strConnectionString, CommandType.Text, strSQL)
			If dtrKey.Read Then
				If Not IsDBNull(dtrKey("LicenseKey")) Then
					strKey = dtrKey("LicenseKey")
					blnSuccess = True
				End If
			End If
			dtrKey.Close()
			dtrKey = Nothing
		Catch ex As Exception
			strKey = ""
		End Try
		strLicenseKey = strKey

		Return blnSuccess

	End Function

#End Region

End Class
