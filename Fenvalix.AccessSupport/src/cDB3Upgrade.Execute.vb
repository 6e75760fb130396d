Option Explicit On
Imports Fenvalix.Common
Imports System.Data.OleDb
Imports System.Data.SqlClient

Partial Public Class cDB3Upgrade

    ''' <summary>
    ''' Steps run in ascending version order. Each gate compares against the version read before the
    ''' upgrade began, and this method never changes it. So a database at version 5 skips through
    ''' Upgrade304 and runs Upgrade305 onward. Applied steps are not undone if a later one fails or
    ''' the user cancels.
    ''' </summary>
    Public Sub ExecuteUpgrade()
        ' Cancellation exits go through Exit Sub inside this Try and return normally without
        ' reaching the Catch. Only exceptions thrown by a step or by the progress calls land
        ' there.
        Try
            ' The task's total is 100, so EndItemConversion takes a cumulative percentage, not an
            ' increment: 20, 40, 60, then 100.
            BeginConversionTask("Upgrading database to version 3.03", 100)

            ' Binds the helper to this connection before any step runs.
            clsDBUpgrade.Init(mconFenvalix)

            ' Lets the UI process pending input, such as a cancel click that sets
            ' gCancelDBUpgrade. Cancellation is only seen at these checks, between groups of
            ' steps.
            DoEvents()

            If gCancelDBUpgrade Then
                ' The open task is ended before leaving so the progress display is not left
                ' running; steps already applied stay applied.
                EndConversionTask()
                Exit Sub
            End If

            ' Each gate is a strict less-than test against the version captured before the run.
            ' For a database at version 3, the first three gates are false and only Upgrade303
            ' runs in this group. At version 0, all four steps run.
            If mUserFenvalixDbVersion < 1 Then Upgrade21()
            ' Progress is reported whether or not the step above ran, so a skipped step still
            ' moves the bar to 20.
            EndItemConversion(20)

            DoEvents()

            If gCancelDBUpgrade Then
                EndConversionTask()
                Exit Sub
            End If

            ' A database at version 1 skips Upgrade21 and applies its first change here.
            If mUserFenvalixDbVersion < 2 Then Upgrade301()
            EndItemConversion(40)

            DoEvents()

            If gCancelDBUpgrade Then
                EndConversionTask()
                Exit Sub
            End If

            If mUserFenvalixDbVersion < 3 Then Upgrade302()
            EndItemConversion(60)

            DoEvents()

            If gCancelDBUpgrade Then
                EndConversionTask()
                Exit Sub
            End If

            ' The mark jumps from 60 straight to 100, so this group's task closes at full.
            If mUserFenvalixDbVersion < 4 Then Upgrade303()
            EndItemConversion(100)

            ' Each version range gets its own progress task, and the next one restarts at 0 of
            ' 100.
            EndConversionTask()

            '********3.04******************************************************************************************************
            BeginConversionTask("Upgrading database to version 3.10", 100)

            ' This check comes right after the new task begins. A cancel seen here leaves the
            ' previous group fully applied and ends a task that has done no work.
            DoEvents()

            If gCancelDBUpgrade Then
                EndConversionTask()
                Exit Sub
            End If

            ' Upgrade304 and Upgrade305 run back to back with no cancel check between them. A
            ' cancel clicked during Upgrade304 is therefore noticed only after Upgrade305 has also
            ' been applied.
            If mUserFenvalixDbVersion < 5 Then Upgrade304()
            EndItemConversion(20)

            If mUserFenvalixDbVersion < 6 Then Upgrade305()
            EndItemConversion(40)

            DoEvents()

            If gCancelDBUpgrade Then
                EndConversionTask()
                Exit Sub
            End If

            If mUserFenvalixDbVersion < 7 Then Upgrade306()
            EndItemConversion(60)

            If mUserFenvalixDbVersion < 8 Then Upgrade307()
            ' Marks in this group are not evenly spaced: 20, 40, 60, 75, 90, then 100.
            EndItemConversion(75)

            DoEvents()

            If gCancelDBUpgrade Then
                EndConversionTask()
                Exit Sub
            End If

            If mUserFenvalixDbVersion < 9 Then Upgrade308()
            EndItemConversion(90)

            DoEvents()

            If gCancelDBUpgrade Then
                EndConversionTask()
                Exit Sub
            End If

            ' Upgrade309 sends no mark of its own, so the bar stays at 90 until Upgrade310 also
            ' finishes.
            If mUserFenvalixDbVersion < 10 Then Upgrade309()

            If mUserFenvalixDbVersion < 11 Then Upgrade310()
            EndItemConversion(100)

            EndConversionTask()
            '********3.10******************************************************************************************************
            BeginConversionTask("Upgrading database to version 3.0.47", 100)

            DoEvents()

            If gCancelDBUpgrade Then
                EndConversionTask()
                Exit Sub
            End If

            If mUserFenvalixDbVersion < 12 Then Upgrade311()
            EndItemConversion(10)

            If mUserFenvalixDbVersion < 13 Then Upgrade312()
            EndItemConversion(20)

            DoEvents()

            If gCancelDBUpgrade Then
                EndConversionTask()
                Exit Sub
            End If

            ' The gate moves from 13 to 15. A database at version 13 or 14 goes straight to
            ' Upgrade314 here, and one at 12 runs Upgrade312 and then Upgrade314.
            If mUserFenvalixDbVersion < 15 Then Upgrade314()
            EndItemConversion(30)

            ' No mark is sent from Upgrade315 through Upgrade317. The bar stays at 30 across two
            ' cancel checks and then moves to 45.
            If mUserFenvalixDbVersion < 16 Then Upgrade315()

            DoEvents()

            If gCancelDBUpgrade Then
                EndConversionTask()
                Exit Sub
            End If

            If mUserFenvalixDbVersion < 17 Then Upgrade316()

            If mUserFenvalixDbVersion < 18 Then Upgrade317()
            EndItemConversion(45)

            DoEvents()

            If gCancelDBUpgrade Then
                EndConversionTask()
                Exit Sub
            End If

            ' Three steps run between these cancel checks with no progress mark, so the bar stays
            ' at 45 until Upgrade321 sets it to 60.
            If mUserFenvalixDbVersion < 19 Then Upgrade318()

            If mUserFenvalixDbVersion < 20 Then Upgrade319()

            If mUserFenvalixDbVersion < 21 Then Upgrade320()

            DoEvents()

            If gCancelDBUpgrade Then
                EndConversionTask()
                Exit Sub
            End If

            If mUserFenvalixDbVersion < 22 Then Upgrade321()
            EndItemConversion(60)

            If mUserFenvalixDbVersion < 23 Then Upgrade322()
            ' Upgrade322 and Upgrade323 send no mark, and the next one, 70, comes only after
            ' Upgrade326.
            If mUserFenvalixDbVersion < 24 Then Upgrade323()


            DoEvents()


            If gCancelDBUpgrade Then
                EndConversionTask()
                Exit Sub
            End If


            If mUserFenvalixDbVersion < 25 Then Upgrade324()
            If mUserFenvalixDbVersion < 26 Then Upgrade325()

            DoEvents()

            If gCancelDBUpgrade Then
                EndConversionTask()
                Exit Sub
            End If

            If mUserFenvalixDbVersion < 27 Then Upgrade326()
            EndItemConversion(70)


            ' The gate moves from 27 to 29, so a database at version 27 or 28 runs Upgrade328 as
            ' its next step.
            If mUserFenvalixDbVersion < 29 Then Upgrade328()
            If mUserFenvalixDbVersion < 30 Then Upgrade329()
            If mUserFenvalixDbVersion < 31 Then Upgrade330()

            DoEvents()

            If gCancelDBUpgrade Then
                EndConversionTask()
                Exit Sub
            End If

            If mUserFenvalixDbVersion < 32 Then Upgrade331()

            If mUserFenvalixDbVersion < 33 Then Upgrade332()
            If mUserFenvalixDbVersion < 34 Then Upgrade333()

            DoEvents()

            If gCancelDBUpgrade Then
                EndConversionTask()
                Exit Sub
            End If

            If mUserFenvalixDbVersion < 35 Then Upgrade334()
            If mUserFenvalixDbVersion < 36 Then Upgrade335()

            DoEvents()

            If gCancelDBUpgrade Then
                EndConversionTask()
                Exit Sub
            End If

            If mUserFenvalixDbVersion < 37 Then Upgrade336()
            ' The later marks in this group each cover several steps: 70 after Upgrade326, 80
            ' after Upgrade336 and 90 after Upgrade341.
            EndItemConversion(80)

            If mUserFenvalixDbVersion < 38 Then Upgrade337()
            If mUserFenvalixDbVersion < 39 Then Upgrade338()

            DoEvents()

            If gCancelDBUpgrade Then
                EndConversionTask()
                Exit Sub
            End If

            If mUserFenvalixDbVersion < 40 Then Upgrade339()
            If mUserFenvalixDbVersion < 41 Then Upgrade340()

            DoEvents()

            If gCancelDBUpgrade Then
                EndConversionTask()
                Exit Sub
            End If

            If mUserFenvalixDbVersion < 42 Then Upgrade341()
            EndItemConversion(90)

            If mUserFenvalixDbVersion < 43 Then Upgrade342()

            DoEvents()

            If gCancelDBUpgrade Then
                EndConversionTask()
                Exit Sub
            End If

            If mUserFenvalixDbVersion < 44 Then Upgrade343()
            If mUserFenvalixDbVersion < 45 Then Upgrade344()
            If mUserFenvalixDbVersion < 46 Then Upgrade345()

            DoEvents()

            If gCancelDBUpgrade Then
                EndConversionTask()
                Exit Sub
            End If
            If mUserFenvalixDbVersion < 47 Then Upgrade346()
            If mUserFenvalixDbVersion < 48 Then Upgrade347()

            ' Version 49 is the highest gate. A database already at 49 or above runs no step in
            ' any group, yet it still receives every task begin, progress mark and task end.
            If mUserFenvalixDbVersion < 49 Then Upgrade348()

            ' This mark is sent only after Upgrade348, so the last group reaches 100 only once
            ' every gated step in it has either run or been skipped.
            EndItemConversion(100)

            EndConversionTask()

        Catch ex As Exception
            ' Any exception aborts every remaining step and is logged as fatal instead of being
            ' rethrown, so the caller returns normally.
            ErrorConversion("Unhandled Error while performing database upgrade.", _
                 ex.Message, ELogPriority.Error)
        End Try

    End Sub

    ''' <summary>
    ''' This path has no Try, no cancel checks and no progress task. The first exception skips every
    ''' later step and propagates to StartInitializationDB, whose handler logs it and raises
    ''' ErrorFlag.
    ''' </summary>
    Public Sub ExecuteInitialize()
        ' Must come before the clsDBUpgrade calls below.
        clsDBUpgrade.Init(mconFenvalix)

        ' Runs through gclsDAFenvalix, not mconFenvalix, and before the other setup steps.
        gclsDAFenvalix.SQLExecuteNoQuery(qryDocRegUpdate)

        ' Each message passes True for Display. ConversionLogMessage copies that onto the status
        ' message it sends to listeners, and it also writes the text to DB_Upgrade.txt.
        ConversionLogMessage("Initialization: Setting up Other Surnames field.", "", ELogPriority.Information, True)
        clsDBUpgrade.InitializeOtherSurnames(MCommon.eTypeOperation.Initialize)

        ConversionLogMessage("Initialization: Making adjustments to attached files fields.", "", ELogPriority.Information, True)
        ' A failure in MoveAttachedFiles leaves FillSortedDates unrun, while the Other Surnames
        ' work already done stays applied.
        clsDBUpgrade.MoveAttachedFiles()

        ConversionLogMessage("Initialization: Filling in date sorting values.", "", ELogPriority.Information, True)
        clsDBUpgrade.FillSortedDates(MCommon.eTypeOperation.Initialize)

    End Sub
End Class
