' Loads and saves one row of tbl_VERSAbsenceType, keyed by AbsenceTypeID, through SqlHelper. The
' constructor reads the ERSDSN setting used as the connection string for every query. A caller
' sets AbsenceTypeID and calls Get_AbsenceInfo to fill AbsenceType from the stored row. To save,
' the caller sets both properties and calls Set_AbsenceInfo, which uses Get_AbsenceInfo to choose
' between updating that row and inserting a new one.
Imports System.Web.HttpContext
Imports System.Data.SqlClient
Imports System.Configuration
Imports Microsoft.ApplicationBlocks.Data

Public Class AbsenceType
	Private _intAbsenceTypeID As Integer
	Private _strAbsenceType As String = ""

	Private intRegion As Integer
	Private strConnect As String
	Private strSQL As String

#Region " Properties "

	Public Sub New()
		intRegion = ConfigurationSettings.AppSettings("Region")
		strConnect = ConfigurationSettings.AppSettings("ERSDSN")
	End Sub

	Public Property AbsenceTypeID() As Integer
		Get
			Return _intAbsenceTypeID
		End Get
		Set(ByVal Value As Integer)
			_intAbsenceTypeID = Value
		End Set
	End Property

	Public Property AbsenceType() As String
		Get
			Return _strAbsenceType
		End Get
		Set(ByVal Value As String)
			_strAbsenceType = Value
		End Set
	End Property

	Public Function Get_AbsenceInfo() As Boolean
		Dim boolInfo As Boolean = False

		strSQL = "Select * From tbl_VERSAbsenceType Where pkAbsenceTypeID = " & _intAbsenceTypeID
		Dim dtrTemp As SqlDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)

		' Only the first matching row is read. When no row matches, the result stays False and
		' _strAbsenceType keeps its current value.
		If dtrTemp.Read() Then
			boolInfo = True

			' A NULL name in the row leaves the current name in place.
			If Not IsDBNull(dtrTemp("AbsenceType")) Then _strAbsenceType = dtrTemp("AbsenceType")
		End If

		dtrTemp.Close()
		dtrTemp = Nothing

		Return boolInfo

	End Function

	Public Function Set_AbsenceInfo()

		Dim intRecsAffected As Integer
		Dim prmArray() As SqlParameter
		Dim strAbsenceType As String = _strAbsenceType

		If Me.Get_AbsenceInfo Then 'Record Exists, Update it!
			' Get_AbsenceInfo replaced the name with the stored one; the caller's new name is saved.
			_strAbsenceType = strAbsenceType
			ReDim prmArray(1)

			prmArray(0) = New SqlParameter("@AbsenceType", SqlDbType.VarChar, 255, "AbsenceType")
			prmArray(0).Value = _strAbsenceType
			' Only AbsenceType and LastUpdated change on update, so DateEntered keeps its original
			' value.
			prmArray(1) = New SqlParameter("@LastUpdated", SqlDbType.DateTime, 8, "LastUpdated")
			prmArray(1).Value = Date.Now

			strSQL = "Update tbl_VERSAbsenceType Set AbsenceType = @AbsenceType, LastUpdated = @LastUpdated " & _
			" Where pkAbsenceTypeID = " & _intAbsenceTypeID
		Else
			ReDim prmArray(2)

			prmArray(0) = New SqlParameter("@AbsenceType", SqlDbType.VarChar, 255, "AbsenceType")
			prmArray(0).Value = _strAbsenceType
			prmArray(1) = New SqlParameter("@DateEntered", SqlDbType.DateTime, 8, "DateEntered")
			prmArray(1).Value = Date.Now
			prmArray(2) = New SqlParameter("@LastUpdated", SqlDbType.DateTime, 8, "LastUpdated")
			prmArray(2).Value = Date.Now
			Dim strFields As String = "(AbsenceType, DateEntered, LastUpdated)"
			Dim strValues As String = "(@AbsenceType, @DateEntered, @LastUpdated)"

			' pkAbsenceTypeID is not supplied in the insert, and _intAbsenceTypeID is left
			' unchanged afterwards.
			strSQL = "Insert Into tbl_VERSAbsenceType " & strFields & " Values " & strValues
		End If

		intRecsAffected = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL, prmArray)

	End Function

#End Region

End Class
