Option Strict Off
Option Explicit On

imports WindRose.ModCommon
imports WindRose.ModPublic

Partial Module Correlate
	
	Public qU1, qDir1, qUsdv1, qUgust1, qU2, qDir2, qUsdv2, qUgust2 As Integer 'Dim flags (qU1 must equal qU2 when sinctronizing)
	Public PredictTimeSeries, SyncTimeSeries, IsCupLidar, SkipSDVs, SkipGusts As Boolean

	Public Const NUbinmax As Integer = 40
	Public Ucalm As Single
	''' <summary>
	''' In VB.NET every name before an As takes that type, so from1 through to2 are all DateTime,
	''' and np1 and np2 are Integer.
	''' </summary>
	Public from1, from2, to1, to2 As DateTime, np1, np2 As Integer
	Private ElapsedSecs As Single
	Private tmpDate1, tmpDate2 As DateTime, tmpSng1, tmpSng2, tmpSng3 As Single
	''' <summary>
	''' Declared Single, so it can hold a fractional hour shift.
	''' </summary>
	Public Hour_shift As Single

	' For further details, errors are discussed in the following papers:
	'    http://www.sciencedirect.com/science/article/pii/S167610451500004X
	'    http://www.sciencedirect.com/science/article/pii/S0960148117309539
	Private tot_uncert_sync, tot_uncert_pred As Single


End Module
