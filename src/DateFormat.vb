Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient


''' <summary>
''' The Region property starts at 0 and must be set before use. 0 and any value other than 1 or 2
''' fall to Case Else.
''' </summary>
Public Class DateFormat
	Private _intRegionID As Integer		'Holds the current region number from the web.config file - 1=USA, 2=UK, 3=Canada



#Region " Properties "
	Public Sub New()

	End Sub

	Public Property Region() As Integer
		Get
			Return _intRegionID
		End Get
		Set(ByVal Value As Integer)
			_intRegionID = Value
		End Set
	End Property
#End Region

#Region " Methods "

	'-----------------------------------------------------------------------------------------
	'Purpose: To format a date as Month/Date/Year or Date/Month/Year
	'Accepts: Take Date part to be formated
	'Returns: Formated Date
	'
	Public Function DisplayFormat(ByVal datFormDate As Date) As String
		Dim strDate As String

		' Only region 2 puts the day first. For day 5 of month 3, region 1 shows 03/05/yyyy and
		' region 2 shows 05/03/yyyy.
		Select Case _intRegionID		'Format as Date/Month/Year, Month/Date/Year, or Year/Month/Date by Region
			Case 1	'USA
				strDate = Format(datFormDate, "MM/dd/yyyy h:mm:ss tt")
			Case 2	'UK
				strDate = Format(datFormDate, "dd/MM/yyyy h:mm:ss tt")
			Case Else	'Canada
				strDate = Format(datFormDate, "MM/dd/yyyy h:mm:ss tt")
		End Select

		Return strDate
	End Function
	Public Function DisplayShortFormat(ByVal datFormDate As Date) As String
		Dim strDate As String

		Select Case _intRegionID		'Format as Date/Month/Year, Month/Date/Year, or Year/Month/Date by Region
			Case 1	'USA
				strDate = Format(datFormDate, "MM/dd/yyyy")
			Case 2	'UK
				strDate = Format(datFormDate, "dd/MM/yyyy")
			Case Else	'Canada
				strDate = Format(datFormDate, "MM/dd/yyyy")
		End Select

		Return strDate
	End Function

	'-----------------------------------------------------------------------------------------
	'Purpose: To format a date as YYYY-MM-DD no matter what its current format is based on Region
	'Accepts: Take Date part to be formated
	'Returns: Formated Date
	'
	Public Function CorrectFormat(ByVal strFormDate As String) As String
		Dim Index As Integer
		Dim intSlashes As Integer = 1
		Dim strDate(3), strChar, strNewDate As String
		Dim strOtherPart As String = ""
		Dim strResult As String = ""

		strDate(1) = ""
		strDate(2) = ""       'Holds actual numbers from the date, seperated by Year, Month, Day
		strDate(3) = ""

		' Digits gather into strDate(1..3), and each non-digit moves to the next part. For
		' "3/5/2024 10:15 AM" the parts are 3, 5 and 2024. From the space onward every character
		' goes to strOtherPart, so it holds " 10:15 AM".
		For Index = 1 To Len(strFormDate)
			strChar = Mid(strFormDate, Index, 1)
			If IsNumeric(strChar) And intSlashes < 4 Then
				strDate(intSlashes) = strDate(intSlashes) + strChar
			Else
				If intSlashes >= 3 Then
					strOtherPart = strOtherPart & strChar
				End If
				intSlashes = intSlashes + 1
			End If
		Next

		' Only region 2 reads the first part as the day, as DisplayFormat writes it. Every other
		' region reads it as the month, so the example above gives "2024-5-3 10:15 AM" for
		' region 2 and "2024-3-5 10:15 AM" otherwise.
		Select Case _intRegionID		'Format as Date/Month/Year, Month/Date/Year, or Year/Month/Date by Region
			Case 1	'USA Format = m/d/yyyy
				strNewDate = strDate(3) & "-" & strDate(1) & "-" & strDate(2)

			Case 2	'UK Format = d/m/yyyy
				strNewDate = strDate(3) & "-" & strDate(2) & "-" & strDate(1)

			Case Else	'Canada Format = m/d/yyyy
				strNewDate = strDate(3) & "-" & strDate(1) & "-" & strDate(2)
		End Select

		strResult = Trim(strNewDate & strOtherPart)

		' Returns an empty string instead of raising an error when the rebuilt text does not parse
		' as a date.
		If Not IsDate(strResult) Then strResult = ""
		Return strResult
	End Function

#End Region

End Class
