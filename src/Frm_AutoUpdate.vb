Imports System.IO
Imports System.Net

''' <summary>
''' Update window that runs the whole update on a background thread. It reads the encoded server
''' address and downloads UpdateList.xml into a temp folder. It drops entries that are already
''' current, then downloads the rest one at a time while driving two progress bars. Finally it
''' copies the downloads over the installed files and restarts the application. Form fields carry
''' state between the worker thread, the WebClient event handlers and the Cancel button.
''' </summary>
Public Class Frm_AutoUpdate
    Dim isCloseThisForm As Boolean = False
    ''' <summary>
    ''' Scratch folder under the startup directory. It holds UpdateList.xml and each download,
    ''' stored under its 'filename' value, until UpdateFile copies them. DelTmpFiles removes it on
    ''' success and through exitApp.
    ''' </summary>
    Dim Tempfolder As String = Application.StartupPath & "\temp" '主程序目录下的temp文件夹
    ''' <summary>
    ''' Filled by getServerURL before the worker thread starts. URLs are built by plain
    ''' concatenation, so the decoded value must end with a slash to reach files beside it.
    ''' </summary>
    Dim address As String = "" '服务器地址,主程序目录下获取
    ''' <summary>
    ''' After ChkUpdateMethod, the 'file' table holds one row per file still to fetch. It is read
    ''' through the columns target, filename, version, filelength, lastmodifydate and startupApp.
    ''' </summary>
    Dim UPdateDataSet As New DataSet
    Dim MyWebClient As New WebClient()
    ''' <summary>
    ''' Sum of 'filelength' over the remaining rows. It is the overall progress bar maximum and the
    ''' cap for the running total in the progress handler.
    ''' </summary>
    Dim Alldownloadbyte As Integer '所有要下载的字节数
    Dim CurrThread As Threading.Thread
    Dim OldVer As String
    Dim NewVer As String
    ''' <summary>
    ''' Handshake between DownFiles and webClient_DownloadFileCompleted. It is cleared before each
    ''' async download and set by the completed handler, which releases the wait loop.
    ''' </summary>
    Dim isContinueDownNextFile As Boolean '是否继续下载下一个文件 
    ''' <summary>
    ''' Bytes of files already finished. The progress handler adds the current file's received bytes
    ''' to get the overall position.
    ''' </summary>
    Dim totalDownCompleteByte As Integer '已完成下载的字节数（即完整文件的字节数）
    ''' <summary>
    ''' Last TotalBytesToReceive reported for the file in progress. The completed handler moves it
    ''' into totalDownCompleteByte and clears it.
    ''' </summary>
    Dim tmp_CurrDownCompleteByte As Long '用于缓存完成下载文件的字节数
    ''' <summary>
    ''' Cooperative stop flag set by exitApp and the Cancel button. DownFiles checks it between
    ''' steps and before each file, and the progress handler cancels the transfer when it sees it.
    ''' </summary>
    Dim isExitThread As Boolean = False '是否强制退出线程
    Dim strStartupAppName As String '解析xml得到，是升级文件的主程序文件名。
    ''' <summary>
    ''' Set by the completed handler for a download that was not cancelled. DownFiles rethrows it
    ''' after the wait, so a failed file stops the update before any installed file is replaced.
    ''' </summary>
    Dim DownloadError As Exception '下载文件失败的原因

    ''' <summary>
    ''' 连接服务器，获取更新列表（服务器版本是否高于主程序版本）
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Connectsvr()
        ' On any failure the Catch goes through exitApp, which sets isExitThread. DownFiles still
        ' calls Getnewversion and ChkUpdate afterwards, which find no list, and then stops at its
        ' isExitThread check.
        Try
            If Not Directory.Exists(Tempfolder) Then '用户临时文件夹不存在
                Directory.CreateDirectory(Tempfolder) '创建客户端临时文件夹
            End If
            Dim remoteFile As String = address + "UpdateList.xml" '服务器地址
            Dim localFile As String = Tempfolder & "\" & "UpdateList.xml" '把小的升级列表文件文件下载到用户临时文件夹中
            MyWebClient.DownloadFile(remoteFile, localFile) '下载小的更新列表文件
        Catch ex As Exception
            picFlag.Image = My.Resources._error
            LblStatus.Text = "检查可更新版本失败..." '服务器连接失败或不存在
            MsgBox("您目前的版本已经是最新版或没有可更新文件，不需要更新升级！", MsgBoxStyle.Exclamation, "系统提示")
            exitApp() '退出
        End Try
    End Sub


    ''' <summary>
    ''' 获取UpdateList.xml文件中的版本文件
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Getnewversion()
        Try
            ' A missing list means Connectsvr did not produce it. Only the status is set here, and
            ' later steps see an empty DataSet.
            If Not File.Exists(Tempfolder & "\" & "UpdateList.xml") Then '用户临时文件夹中的更新列表文件不存在
                picFlag.Image = My.Resources._error
                LblStatus.Text = "检查可更新版本失败，请检查网络或服务器设置..." '服务器连接失败
                Exit Sub
            End If
            ' ReadXml infers tables from the XML elements, so the 'file' table used later exists
            ' only if the list contains file elements.
            UPdateDataSet.ReadXml(Tempfolder & "\" & "UpdateList.xml") '加载
            If UPdateDataSet.Tables.Count = 0 Then
                picFlag.Image = My.Resources._error
                LblStatus.Text = "检查可更新版本失败..." '无法加载
                Exit Sub
            End If
            ' A list whose first table has no rows is reported as unreadable rather than as
            ' already up to date.
            If UPdateDataSet.Tables(0).Rows.Count <= 0 Or UPdateDataSet Is Nothing Then
                picFlag.Image = My.Resources._error
                LblStatus.Text = "检查可更新版本失败..." '无法加载
                Exit Sub
            End If
        Catch ex As Exception
            picFlag.Image = My.Resources._error
            LblStatus.Text = "检查可更新版本失败..." '无法读取updatelist.xml文件或文件不存在
        End Try
    End Sub

    ''' <summary>
    ''' 检查是否需要升级，将不需要升级的文件从更新列表中去掉(不存在的文件就下载，如果版本不一致就更新）
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ChkUpdate()
        Try
            ' Pruning runs first, so the checks below and the byte total see only files that need
            ' updating.
            ChkUpdateMethod()
            If UPdateDataSet.Tables.Count = 0 Then
                picFlag.Image = My.Resources._error
                LblStatus.Text = "检查可更新版本失败..." '无法加载
                Exit Sub
            End If
            ' Every row was dropped as current, so there is nothing to download and the window
            ' closes.
            If UPdateDataSet.Tables("file").Rows.Count = 0 Then
                MsgBox("您目前的版本已经是最新版，不需要更新升级！", MsgBoxStyle.Exclamation, "系统提示") '没有需要更新的文件
                exitApp() '退出程序
                Exit Sub
            End If

            ' The first remaining row supplies the versions shown before downloading starts.
            ' DownFiles refreshes these labels for each file.
            Dim oldFile As String = Application.StartupPath & "\" & UPdateDataSet.Tables("file").Rows(0)("target") '读出第一行记录的目标文件//旧版本
            lblCurrVer.Text = "当前版本：" & Getcurversion(oldFile) '旧版本号，主程序版本

            lblServerVer.Text = "服务器版本：" & UPdateDataSet.Tables("file").Rows(0)("version") '新版本号，服务器

            ' Computed after pruning, so the overall total counts only files that will actually be
            ' downloaded.
            ChkAlldownloadbtye() '如果存在需要更新或下载的文件，就将該文件的文件字节数加到总字节数上（以便下载整个"系统进度条"使用）
        Catch ex As Exception
            picFlag.Image = My.Resources._error
            LblStatus.Text = "检查可更新版本失败..." '无法读取文件
        End Try
    End Sub

    ''' <summary>
    ''' 下载所有需要更新的文件
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DownFiles()
        Try
            ' With no network the window closes without contacting the server.
            If My.Computer.Network.IsAvailable = False Then
                MsgBox("您电脑目前没有联网，无法更新升级，请稍后再试！", MsgBoxStyle.Exclamation, "持家系统提示")
                exitApp() '退出程序
                Exit Sub
            End If

            ' The confirmation box is shown from the worker thread. Answering No ends the update
            ' before any download.
            If MsgBox("确定要现在进行应用程序更新升级吗？", MsgBoxStyle.Exclamation Or MsgBoxStyle.YesNo, "系统提示") = vbNo Then
                exitApp() '用户点击了“否”，退出程序
                Exit Sub
            End If
            picFlag.Image = My.Resources.Link
            LblStatus.Text = "正在检查可用更新..."

            Connectsvr() '连接服务器


            picFlag.Image = My.Resources.Link
            LblStatus.Text = "正在检查可用更新..."
            Getnewversion() '获取UpdateList.xml文件，存入到UpdateDataSet中
            picFlag.Image = My.Resources.Link
            LblStatus.Text = "正在检查可用更新..."
            ChkUpdate() '检查并更新UpdateDataset中的内容
            picFlag.Image = My.Resources.Link
            LblStatus.Text = "正在下载更新文件..."

            ' exitApp may already have run inside Connectsvr or ChkUpdate (no list, or nothing to
            ' update). Stopping here avoids touching the progress bars or ending processes.
            If isExitThread = True Then '强制退出线程
                Exit Sub
            End If


            Dim tempURL As String = ""
            ' The row count is captured once. ChkUpdateMethod has already removed current rows, so
            ' each index here is a file to fetch.
            Dim counts As Integer = UPdateDataSet.Tables("file").Rows.Count - 1
            totalDownCompleteByte = 0 '设置 已完成下载的总字节数
            lblPercent_Curr.Text = ""
            lblPercent_Total.Text = ""
            With Progressdownload '设置“总体进度条”各值
                .Minimum = 0
                ' The progress handler never sets a value above this maximum, because it caps the
                ' running total at Alldownloadbyte.
                .Maximum = Alldownloadbyte
                .Value = 0
            End With

            If UPdateDataSet.Tables.Count = 0 Then
                picFlag.Image = My.Resources._error
                LblStatus.Text = "检查可更新版本失败..." '无法加载
                Exit Sub
            End If

            '''''''''''''''''''''杀死主程序进程进行更新操作//begin'''''''''''''''''''''
            For Each thispoc As Process In Process.GetProcesses
                ' Ends the first running process with this name so its files can be replaced.
                ' UpdateFile later also ends processes named after each target.
                If thispoc.ProcessName = "JYHKS" Then
                    thispoc.Kill()
                    Exit For
                End If
            Next
            '''''''''''''''''''''杀死主程序进程进行更新操作//end'''''''''''''''''''''
            For i As Integer = 0 To counts
                ' Checked per file, so Cancel takes effect at the next file boundary even if the
                ' progress handler has not fired.
                If isExitThread = True Then '强制退出线程
                    Exit Sub
                End If
                Dim oldFile As String = Application.StartupPath & "\" & UPdateDataSet.Tables("file").Rows(i)("target") '读出当前记录的目标文件//旧版本
                lblCurrVer.Text = "当前版本：" & Getcurversion(oldFile) '旧版本号，主程序版本

                lblServerVer.Text = "服务器版本：" & UPdateDataSet.Tables("file").Rows(i)("version") '新版本号，服务器
                ' The server path mirrors the target's relative path. The local copy, however, is
                ' stored in the temp folder under 'filename'.
                tempURL = address & UPdateDataSet.Tables("file").Rows(i)("target").ToString

                ' WebClient runs one operation at a time, so any transfer still in progress is
                ' cancelled before the next DownloadFileAsync.
                If MyWebClient.IsBusy Then
                    MyWebClient.CancelAsync() '关闭当前正在进行的下载
                End If

                ' Removing before adding keeps exactly one subscription of each handler across
                ' iterations. Otherwise each event would run once per file already processed and
                ' add to totalDownCompleteByte repeatedly.
                RemoveHandler MyWebClient.DownloadProgressChanged, AddressOf webClient_DownloadProgressChanged '先去掉上一个文件添加的事件，以免重复执行
                RemoveHandler MyWebClient.DownloadFileCompleted, AddressOf webClient_DownloadFileCompleted
                AddHandler MyWebClient.DownloadProgressChanged, New DownloadProgressChangedEventHandler(AddressOf webClient_DownloadProgressChanged) '覆盖ProgressChangedEventHandler事件
                AddHandler MyWebClient.DownloadFileCompleted, New System.ComponentModel.AsyncCompletedEventHandler(AddressOf webClient_DownloadFileCompleted) '覆盖DownloadFileCompleted事件
                lblCurrDownFile.Text = "当前下载文件：" & UPdateDataSet.Tables("file").Rows(i)("filename") '设置当前下载文件
                lblPorportionText.Text = i + 1 & "/" & UPdateDataSet.Tables("file").Rows.Count '改变“已完成文件与要下载文件数的比例”
                With ProgressCdownload '设置“下载子文件进度条”的最大值
                    .Minimum = 0
                    ' The file progress bar is scaled to the length declared in the list, not the
                    ' length the server reports.
                    .Maximum = UPdateDataSet.Tables("file").Rows(i)("filelength") '设置进度条最大值
                    .Value = 0 '每下载读完一个文件，需要将进度条置为0，以便下一个子文件下载
                End With

                ' The return value is discarded; the call only throws when the target resolves
                ' outside the startup folder, aborting before the download. Example: target
                ' '..\x.dll' resolves one level above the folder and raises IOException.
                CombineWithinFolder(Application.StartupPath, UPdateDataSet.Tables("file").Rows(i)("target")) '目标文件须位于主程序目录内
                Dim tempLocalFileFullPath As String = CombineWithinFolder(Tempfolder, UPdateDataSet.Tables("file").Rows(i)("filename")) '本地文件名（含绝对路径）
                Dim remoteUrl As New System.Uri(tempURL) '服务器文件URL
                ' Both resets must come before the async start, because the completed handler sets
                ' the flag and adds the cached bytes once the file finishes.
                isContinueDownNextFile = False
                tmp_CurrDownCompleteByte = 0
                MyWebClient.DownloadFileAsync(remoteUrl, tempLocalFileFullPath) '开始下载

                ' Waits until webClient_DownloadFileCompleted sets the flag, turning the async
                ' download into a sequential one-file-at-a-time loop. The loop ends only when the
                ' completed handler, raised while this thread waits, runs.
                While isContinueDownNextFile = False '当前文件下载未完成前，一直循环下载(利用该代码，可以在下载完成后，webClient_DownloadFileCompleted回调函数中，设置isContinueDownNextFile的值为true，以便跳出循环)
                End While
                ' Throwing here lands in the Catch below, so UpdateFile never runs and the
                ' installed files stay as they were.
                If DownloadError IsNot Nothing Then Throw DownloadError '下载失败，不再更新文件
            Next

            ' Progress events may stop short of the declared lengths, so the bars are forced to
            ' full once every file has arrived.
            lblPercent_Curr.Text = "100%"
            lblPercent_Total.Text = "100%"
            With ProgressCdownload '设置“下载子文件进度条”的最大值
                If .Value < .Maximum Then .Value = .Maximum
            End With
            With Progressdownload '设置“总体进度条”各值
                If .Value < .Maximum Then .Value = .Maximum
            End With


            ' Every file has completed, so the client is released before the installed files are
            ' swapped.
            MyWebClient.CancelAsync()
            MyWebClient.Dispose() '下载完所有文件，释放WebClient资源，关闭当前正在进行的下载

            ' A Cancel during the last file sets the flag after the loop's own check. Stopping
            ' here skips replacing files.
            If isExitThread = True Then '强制退出线程
                Exit Sub
            End If

            picFlag.Image = My.Resources.Ready
            LblStatus.Text = "正在更新文件..."
            ' The order is replace, then clean up, then launch. UpdateFile rethrows on failure, so
            ' a failed copy skips both temp deletion and the restart.
            UpdateFile() '将下载的所有文件更新到客户端目录
            DelTmpFiles() '删除temp目录下的所有文件及其本身
            LblStatus.Text = "更新升级完成..."

            picFlag.Image = My.Resources.Ready
            LblStatus.Text = "正在启动应用程序..."
            Startexe() '启动应用程序
        Catch ex As Exception
            MsgBox("系统无法完成该操作，原因是：" & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "系统提示")
            picFlag.Image = My.Resources._error
            LblStatus.Text = "下载更新文件失败..." '系统磁盘空间不够或未联网
        End Try
    End Sub

    ''' <summary>
    '''计算所有需要下载的字节数
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ChkAlldownloadbtye()
        If UPdateDataSet.Tables.Count = 0 Then
            picFlag.Image = My.Resources._error
            LblStatus.Text = "检查可更新版本失败..." '无法加载
            Exit Sub
        End If

        Try
            ' The program to restart comes only from the first row's startupApp. Startexe falls
            ' back to a fixed name when it is blank.
            strStartupAppName = UPdateDataSet.Tables("file").Rows(0)("startupApp") '记录最后启动的应用程序名
            For i As Integer = 0 To UPdateDataSet.Tables("file").Rows.Count - 1
                ' Adds to the field, which starts at zero and is filled once per update. Example:
                ' rows of 1200, 3000 and 800 bytes give 5000.
                Alldownloadbyte += UPdateDataSet.Tables("file").Rows(i)("filelength") '累加更新文件的总字节
            Next
        Catch ex As Exception
            MsgBox("系统无法完成该操作，原因是：" & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "系统提示")
        End Try
    End Sub

    ''' <summary>
    ''' 检查是否需要升级，将不需要升级的文件从更新列表中去掉
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ChkUpdateMethod()
        If UPdateDataSet.Tables.Count = 0 Then
            picFlag.Image = My.Resources._error
            LblStatus.Text = "检查可更新版本失败..." '无法加载
            Exit Sub
        End If

        Dim oldVersinfo As String '旧版本
        Dim newVersinfo As String '新版本

        Try
            ' Rows whose target file is absent skip every check below and are kept, so new files
            ' get downloaded.
            Dim counts As Integer = UPdateDataSet.Tables("file").Rows.Count - 1
            For i As Integer = 0 To counts '循环检查和去掉不需要更新的文件
                If File.Exists(Application.StartupPath & "\" & UPdateDataSet.Tables("file").Rows(i)("target")) Then '文件存在
                    newVersinfo = UPdateDataSet.Tables("file").Rows(i)("version") '更新列表文件中存在的“文件”的最新版本号
                    ' A non-blank listed version means file versions are compared. A blank one
                    ' falls back to comparing timestamps.
                    If Not IsStringNull(newVersinfo) Then
                        oldVersinfo = Getcurversion(Application.StartupPath & "\" & UPdateDataSet.Tables("file").Rows(i)("target")) '从旧版文件中得到该文件版本号
                        '记录版本号的字符串值转为 Version 以逐段比较，如:2.1.4 < 2.3 < 2.10
                        Dim tmp_NewVersinfo As Version = New Version(newVersinfo) '将新版本的文本转为版本号（更新文件的版本号）
                        ' A target without a readable file version counts as 0.0, so any listed
                        ' version is newer and the file is downloaded.
                        Dim tmp_OldVersinfo As Version = New Version(0, 0)
                        If Not IsStringNull(oldVersinfo) Then tmp_OldVersinfo = New Version(oldVersinfo) '将所旧版本的文本转为版本号（主程序中的版本号）

                        ' Version compares part by part numerically. Local 2.10.0 against listed
                        ' 2.3.1 counts as newer (10 > 3), so the row is dropped; local 2.3 against
                        ' listed 2.10 keeps it.
                        If tmp_OldVersinfo >= tmp_NewVersinfo Then '新旧版本相同时，不更新
                            ' After deleting one row the method calls itself and returns. This
                            ' restarts the scan from the first row instead of continuing with the
                            ' current index, and each pass drops at most one row.
                            UPdateDataSet.Tables("file").Rows(i).Delete() '新旧相同，不更新
                            ChkUpdateMethod() '重新检查
                            Exit Sub
                        End If
                    Else
                        Dim NeedCheckFile As String = Application.StartupPath & "\" & UPdateDataSet.Tables("file").Rows(i)("target")

                        Dim lastwritetimeBYoldfile As DateTime = File.GetLastWriteTime(NeedCheckFile) '主程序目录中的
                        ' lastmodifydate must convert to DateTime. A value that cannot convert
                        ' throws, and the Catch reports it, leaving the remaining rows unchecked.
                        Dim targettimeBYnewfile As DateTime = UPdateDataSet.Tables("file").Rows(i)("lastmodifydate") '加密小文件updatelist.xml中的
                        ' A local file written at or after the listed time is treated as current.
                        If lastwritetimeBYoldfile >= targettimeBYnewfile Then
                            UPdateDataSet.Tables("file").Rows(i).Delete() '新旧相同，不更新
                            ChkUpdateMethod() '重新检查
                            Exit Sub
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            MsgBox("系统无法完成该操作，原因是：" & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "系统提示")
            picFlag.Image = My.Resources._error
            LblStatus.Text = "升级失败，无法分析更新版本..." '升级的版本和原版不一样
        End Try
    End Sub

    ''' <summary>
    ''' 将相对路径拼接到指定目录下，并确保结果仍位于该目录内
    ''' </summary>
    ''' <param name="baseFolder">目录</param>
    ''' <param name="relativePath">相对路径</param>
    ''' <returns>完整路径</returns>
    ''' <remarks></remarks>
    Private Function CombineWithinFolder(ByVal baseFolder As String, ByVal relativePath As String) As String
        ' Trimming and then appending one separator makes the prefix test match whole folder
        ' names. Example: base C:\App becomes C:\App\, so C:\App2\x.dll is rejected while
        ' C:\App\sub\x.dll is accepted.
        Dim fullBase As String = Path.GetFullPath(baseFolder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        ' GetFullPath resolves '..' segments before the prefix test, so a path that climbs out of
        ' the folder fails the test and throws IOException.
        Dim fullPath As String = Path.GetFullPath(baseFolder & "\" & relativePath)
        If Not fullPath.StartsWith(fullBase, StringComparison.OrdinalIgnoreCase) Then
            Throw New IOException("文件路径超出程序目录：" & relativePath)
        End If
        Return fullPath
    End Function

    ''' <summary>
    ''' 获取当前程序版本号
    ''' </summary>
    ''' <param name="filepath">返回文件版本号</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function Getcurversion(ByVal filepath As String) As String
        Try
            ' Returns an empty string for a missing file or any error. ChkUpdateMethod treats that
            ' as version 0.0.
            If Not File.Exists(filepath) Then
                Return "" '文件不存在
            End If
            ' FileVersion is Nothing for a file without a version resource. ToString then throws,
            ' and the Catch returns an empty string.
            Return FileVersionInfo.GetVersionInfo(filepath).FileVersion.ToString
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' 将下载的所有文件更新到客户端目录
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateFile()
        If UPdateDataSet.Tables.Count = 0 Then
            picFlag.Image = My.Resources._error
            LblStatus.Text = "检查可更新版本失败..." '无法加载
            Exit Sub
        End If

        Try
            ' The process list is captured once before the loop, so a process started during the
            ' copy is not seen.
            Dim allProcesses() As Process = Process.GetProcesses

            '下载完后，更新文件
            For i As Integer = 0 To UPdateDataSet.Tables("file").Rows.Count - 1
                Dim filenameTemp As String = UPdateDataSet.Tables("file").Rows(i)("filename") '新版本（临时文件）目录
                Dim oldfileTemp As String = UPdateDataSet.Tables("file").Rows(i)("target") '旧版本（主程序）目录
                Dim strtmpStr() As String = Split(oldfileTemp, ".")
                ' Strips the last extension to form a process name. Example: 'Tool.exe' gives
                ' 'Tool' and 'a.b.dll' gives 'a.b'.
                Dim strProcessName As String = Mid(oldfileTemp, 1, Len(oldfileTemp) - Len(strtmpStr(strtmpStr.Length - 1)) - 1)
                For Each thispoc As Process In allProcesses
                    If thispoc.ProcessName = strProcessName Then
                        ' Only the first process with that name is ended for each row.
                        thispoc.Kill()
                        Exit For
                    End If
                Next
                ' Both paths are confined to their folders, so a list entry cannot make the copy
                ' read or write outside them.
                Dim newfile As String = CombineWithinFolder(Tempfolder, filenameTemp)
                Dim oldfile As String = CombineWithinFolder(Application.StartupPath, oldfileTemp)
                ' Deleting first and then copying with overwrite replaces the installed file. A
                ' file still in use makes Delete throw, and the Catch reports it.
                If File.Exists(oldfile) Then '将原来的文件存在，先删除原文件
                    File.Delete(oldfile)
                End If
                File.Copy(newfile, oldfile, True) '更新文件
            Next
        Catch ex As Exception
            MsgBox("升级到新版本失败，可能应用程序未关闭...", MsgBoxStyle.Exclamation, "系统提示")
            ' Rethrows so the Catch in DownFiles reports the error and skips temp deletion and
            ' restart. Files copied before the failure remain replaced.
            Throw '升级失败，不再删除临时文件和启动应用程序
        End Try
    End Sub

    ''' <summary>
    ''' 删除temp目录下的所有文件及其本身
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DelTmpFiles()
        Try
            If Directory.Exists(Tempfolder) Then '如果存在，就删除文件夹
                '先删除现目录下的所有文件，然后再删现文件夹本身。
                DeleteDirFiles(Me(Tempfolder))
                Directory.Delete(Tempfolder)
            End If
        Catch ex As Exception
            MsgBox("系统无法完成该操作，原因是：" & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "系统提示")
        End Try
    End Sub

    ''' <summary>
    '''删除temp目录下的所有文件，使用 me.dirChildFiles() 替代调用
    ''' </summary>
    ''' <param name="strDirFiles">所有文件全路径</param>
    ''' <remarks></remarks>
    Private Sub DeleteDirFiles(ByVal strDirFiles() As String)
        Try
            ' Paths that no longer exist are skipped. The first failing delete stops the loop and
            ' is reported.
            For i As Short = 0 To UBound(strDirFiles)
                If File.Exists(strDirFiles(i)) Then
                    File.Delete(strDirFiles(i))
                End If
            Next
        Catch ex As Exception
            MsgBox("系统无法完成该操作，原因是：" & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "系统提示")
        End Try
    End Sub

    ''' <summary>
    '''获取temp目录下的所有文件全路径，调用方法：Me("temp文件夹地址")
    ''' </summary>
    ''' <param name="str_path">temp文件夹地址</param>
    ''' <value></value>
    ''' <returns>返回所有文件全路径</returns>
    ''' <remarks></remarks>
    Default Public ReadOnly Property dirChildFiles(ByVal str_path As String) As Array
        Get
            ' Returns top-level file paths only. Callers reach it as Me(folder) through this
            ' default property.
            Return Directory.GetFiles(str_path)
        End Get
    End Property

    ''' <summary>
    ''' 启动应用程序
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Startexe()
        Try
            ' Fallback name used when the list gave no startupApp.
            Dim tmpStartupAppName As String = "JYHKS.exe"
            If Not IsStringNull(strStartupAppName) Then tmpStartupAppName = strStartupAppName '如果不为空，则赋值
            ' Confined to the startup folder. A startupApp that climbs outside throws, and the
            ' Catch reports that the restart failed.
            Dim tempstartupexe As String = CombineWithinFolder(Application.StartupPath, tmpStartupAppName) '执行应用程序exe文件
            If Not File.Exists(tempstartupexe) Then
                MsgBox("更新升级成功，但应用程序不存在了，未能启动应用程序，请手动启动...", MsgBoxStyle.Exclamation, "系统提示")
            Else
                Process.Start(tempstartupexe) '启动应用程序
            End If

            ' Reached whether or not the program was found, so the window closes after the update
            ' either way. An exception before this point skips exitApp.
            Call exitApp() '升级完成，退出程序
        Catch ex As Exception
            MsgBox("更新升级成功，但未能启动应用程序，请手动启动...", MsgBoxStyle.Exclamation, "系统提示")
        End Try
    End Sub


    ''' <summary>
    ''' 获取服务器地址（读取xml文件中的节点并解密）
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub getServerURL()
        Try
            Dim updateurlxml As String = Application.StartupPath & "\ServerUrl.xml"

            Dim xml As XmlFiles = New XmlFiles(updateurlxml) '实例化解析缓存xml类

            ' The node holds the address in encoded form. De_Mi turns it into the base URL that
            ' Connectsvr and DownFiles put in front of file names.
            address = xml.GetNodeValue("//serverurl")
            address = De_Mi(address)

            xml = Nothing
        Catch ex As Exception
            MsgBox("系统无法完成该操作，原因是：" & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "系统提示")
        End Try
    End Sub

    ''' <summary>
    ''' 退出程序
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub exitApp()
        Try
            ' Flags are set before Close. isCloseThisForm lets FormClosing allow the close, and
            ' isExitThread stops the worker at its next check.
            isExitThread = True '强制退出线程
            isCloseThisForm = True
            ' Temp files are removed on every exit path, so the next run downloads a fresh list.
            DelTmpFiles() ' 删除临时文件夹
            Me.Close() '退出应用程序
        Catch ex As Exception
            MsgBox("系统无法完成该操作，原因是：" & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "系统提示")
        End Try
    End Sub

    ''' <summary>
    ''' 解密算法：将字符串的前一半（长度为奇数时多取一个字符）移到后一半字符串后面，再反转字符串。
    ''' </summary>
    ''' <param name="ems">加密后的字符串</param>
    ''' <remarks></remarks>
    Private Function De_Mi(ByVal ems) As Object
        De_Mi = ""
        ' Blank input returns an empty string, which leaves address empty.
        If IsStringNull(ems) Then
            Exit Function
        Else
            Dim tmpems As String = ems '赋值

            Dim oldLen As Integer = Len(tmpems)  '记录原始长度
            Dim strLeft As String
            ' Odd lengths put the middle character in the left part. Example: 'abcde' splits into
            ' 'abc' and 'de', joins to 'deabc' and reverses to 'cbaed'; 'abcd' gives 'ab' and
            ' 'cd', then 'cdab', then 'badc'.
            If oldLen Mod 2 = 0 Then '长度为偶数值
                strLeft = Microsoft.VisualBasic.Left(tmpems, Int(oldLen / 2))
            Else '长度为奇数值
                strLeft = Microsoft.VisualBasic.Left(tmpems, Int((oldLen / 2)) + 1)
            End If


            Dim strRight As String = Microsoft.VisualBasic.Right(tmpems, oldLen - Len(strLeft)) '取后一部分
            Dim tmpStr As String = strRight & strLeft '拼接

            De_Mi = StrReverse(tmpStr)
        End If
    End Function

    ''' <summary>
    ''' 判断传入的字符串是否为null或空字符串
    ''' </summary>
    ''' <param name="tmpStr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsStringNull(ByVal tmpStr As Object) As Boolean
        ' DBNull covers missing DataRow values. Len returns 0 for Nothing and for an empty string,
        ' so both count as blank.
        If IsDBNull(tmpStr) Then
            Return True
        ElseIf Len(tmpStr) = 0 Then
            Return True '空 
        End If
        Return False
    End Function


    ''' <summary>
    ''' 使用意默认浏览器打开URL地址
    ''' </summary>
    ''' <param name="strURL">URL地址</param>
    ''' <remarks></remarks>
    Public Sub OpenURLAddress(ByVal strURL As String)
        Try
            ' A blank URL is ignored; otherwise the shell opens it with the default handler.
            If IsStringNull(strURL) Then Exit Sub
            Process.Start(strURL)
        Catch ex As Exception
            MsgBox("系统无法完成该操作，原因是：" & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "系统提示")
        End Try
    End Sub

    ''' <summary>
    '''下载文件进度条显示 
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub webClient_DownloadProgressChanged(ByVal sender As Object, ByVal e As DownloadProgressChangedEventArgs)
        Try
            ' Cancelling here works because this handler fires during the transfer. CancelAsync
            ' raises the completed handler with Cancelled set, which releases the wait in
            ' DownFiles.
            If isExitThread = True Then '强制退出线程
                MyWebClient.CancelAsync() '取消下载
                Exit Sub
            End If
            Dim current As Long = e.BytesReceived
            Dim completeCount As Long = e.TotalBytesToReceive
            ' The overall position is the finished files' bytes plus this file's received bytes.
            ' It is capped at the planned total because reported sizes can exceed the listed ones.
            Dim totalcomplete As Integer = totalDownCompleteByte + current '已完成的总字节数
            If totalcomplete > Alldownloadbyte Then totalcomplete = Alldownloadbyte '修正总字节数溢出

            ' Units follow the size: above 1 MiB, two-decimal megabytes (2,621,440 bytes shows
            ' 2.5M); for a file under 1 KiB, bytes; otherwise whole kilobytes by integer division
            ' (5000 bytes shows 4K).
            If current > 1048576 Then
                lblFileSizeProportion.Text = Math.Round(current / 1048576, 2) & "M/" & Math.Round(completeCount / 1048576, 2) & "M"
            ElseIf completeCount < 1024 Then
                lblFileSizeProportion.Text = current & "B/" & completeCount & "B"
            Else
                lblFileSizeProportion.Text = (current \ 1024) & "K/" & (completeCount \ 1024) & "K"
            End If


            ' The same unit rules apply to the running total, chosen by the received amount rather
            ' than the planned total.
            If totalcomplete > 1048576 Then
                lblTotalFileSizeProportion.Text = Math.Round(totalcomplete / 1048576, 2) & "M/" & Math.Round(Alldownloadbyte / 1048576, 2) & "M"
            ElseIf totalcomplete < 1024 Then
                lblTotalFileSizeProportion.Text = totalcomplete & "B/" & Alldownloadbyte & "B"
            Else
                lblTotalFileSizeProportion.Text = totalcomplete \ 1024 & "K/" & Alldownloadbyte \ 1024 & "K"
            End If
            
            With ProgressCdownload
                ' A value beyond the bar's listed length is skipped rather than clamped. The bar
                ' and percentage keep their last value until completion fills them.
                If current <= .Maximum Then
                    .Value = current
                    lblPercent_Curr.Text = Math.Round((current / .Maximum) * 100) & "%"
                End If
            End With
            With Progressdownload '设置“总体进度条”各值
                If totalcomplete <= .Maximum Then
                    .Value = totalcomplete
                    lblPercent_Total.Text = Math.Round((totalcomplete / .Maximum) * 100) & "%"
                End If
            End With

            ' Recorded on every event, so the completed handler knows the size of the file just
            ' finished.
            tmp_CurrDownCompleteByte = completeCount '缓存完成下载文件的字节数
        Catch ex As Exception
            MsgBox("系统无法完成该操作，原因是：" & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "持家系统提示")
        End Try
    End Sub

    ''' <summary>
    ''' 下载文件完成处理 
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub webClient_DownloadFileCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        Try
            ' A cancelled transfer leaves DownloadError unchanged, and DownFiles then stops on
            ' isExitThread instead.
            If Not e.Cancelled Then DownloadError = e.Error '记录下载失败的原因（取消时由 isExitThread 处理）
            ' Uses the last reported total size, not filelength, so the running total follows what
            ' the server sent.
            totalDownCompleteByte += tmp_CurrDownCompleteByte '将前一个文件已经下载的文件字节数加入到总字节数
            tmp_CurrDownCompleteByte = 0 '清空缓冲字节数
            With ProgressCdownload
                If .Value < .Maximum Then .Value = .Maximum
            End With
            ' Set last, so DownFiles resumes only after the totals are updated.
            isContinueDownNextFile = True '设置可以继续循环下载其他文件
        Catch ex As Exception
            MsgBox("系统无法完成该操作，原因是：" & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "持家系统提示")
        End Try
    End Sub

    Private Sub Frm_AutoUpdate_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            ' Only exitApp sets this flag, so the close box and other close requests are refused
            ' while the update runs.
            If isCloseThisForm = False Then
                e.Cancel = True '不能关闭窗体
                Exit Sub
            End If
        Catch ex As Exception
            MsgBox("系统无法完成该操作，原因是：" & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "系统提示")
        End Try
    End Sub

    '窗体关闭时执行程序
    Private Sub Frm_AutoUpdate_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try
            Me.Dispose() '程序退出时，释放窗体资源
        Catch ex As Exception
            MsgBox("系统无法完成该操作，原因是：" & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "系统提示")
        End Try
    End Sub

    ''' <summary>
    ''' 取消更新文件，并关闭程序
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Try
            If MsgBox("您确定要取消更新升级吗？", MsgBoxStyle.Exclamation Or MsgBoxStyle.YesNo, "系统提示") = vbNo Then
                Exit Sub
            End If
            ' The flag is set first so the worker can reach an exit point. Join then blocks the UI
            ' thread until DownFiles returns, and exitApp closes the window.
            isExitThread = True '强制退出线程
            CurrThread.Join() '停止线程执行
            Call exitApp() '退出程序
        Catch ex As Exception
            MsgBox("系统无法完成该操作，原因是：" & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "系统提示")
        End Try
    End Sub

    Private Sub Frm_AutoUpdate_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        Try
            Me.Activate()

            isCloseThisForm = False '设置可以关闭窗体
            isExitThread = False '不强制退出线程

            ' A second check for another running copy of this updater; if one exists, this window
            ' is disposed.
            If Diagnostics.Process.GetProcessesByName(Diagnostics.Process.GetCurrentProcess.ProcessName).Length > 1 Then
                Me.Dispose()
            End If

            ' Must finish before the thread starts, because DownFiles builds every URL from
            ' address.
            Call getServerURL() '获取地址

            ' Lets the worker thread and the WebClient handlers set control properties directly
            ' without raising the cross-thread exception.
            CheckForIllegalCrossThreadCalls = False '设置线程安全
            CurrThread = New Threading.Thread(AddressOf DownFiles)
            CurrThread.Start() '开始下载
            btnCancel.Focus()
        Catch ex As Exception
            MsgBox("系统无法完成该操作，原因是：" & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "系统提示")
        End Try
    End Sub

    ''' <summary>
    ''' 初始化方法
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Frm_AutoUpdate_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Dim app As System.Diagnostics.Process = System.Diagnostics.Process.GetCurrentProcess()
            ' Another process with this program's name means an updater is already running, so
            ' this one exits instead of sharing the temp folder.
            If System.Diagnostics.Process.GetProcessesByName(app.ProcessName).Length > 1 Then
                MsgBox("自动更新升级程序 已经运行了，无须再运行！！", MsgBoxStyle.Exclamation, "系统提示")
                exitApp()
                Exit Sub
            End If

            For Each thiproc As Process In System.Diagnostics.Process.GetProcessesByName(app.ProcessName)
                If thiproc.Id <> app.Id And thiproc.MainModule.FileName = app.MainModule.FileName Then
                    thiproc.Kill()
                End If
            Next
        Catch ex As Exception
            MsgBox("系统无法完成该操作，原因是：" & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "系统提示")
        End Try
    End Sub

    Private Sub linkWeb_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles linkWeb.LinkClicked
        ' Opens a fixed product page through OpenURLAddress.
        Call OpenURLAddress("http://www.product.example")
    End Sub

End Class
