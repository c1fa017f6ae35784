' Derives a machine fingerprint from the first processor's ID and the first disk's PNP device ID
' and signature, hashed to Get_MD5's 16-character form. The function get輚 then checks a per-user
' registry "regcode" against an MD5 of the Cup field and the application name. A caller must store
' the fingerprint in Cup before calling get輚, because an unset Cup concatenates as empty.
' getOsName is an independent OS classifier.
Imports Microsoft.Win32
Module ModuRegs
    Public Cup As String
    ''' <summary>
    ''' 获取系统硬件信息（CPU序列号+硬盘号)  
    ''' </summary>
    ''' <returns></returns>
    Public Function c啊u啊p啊() As String
        Dim cpu$ = "戱锕"
        Dim hdId$ = IDEHard()
        Dim sm$ = ""
        Dim result$
        Dim objMC As System.Management.ManagementClass
        Dim moc As System.Management.ManagementObjectCollection
        Dim mo As System.Management.ManagementObject
        objMC = New System.Management.ManagementClass("Win32_Processor")
        moc = objMC.GetInstances()
        ' Only the first processor instance is read.
        For Each mo In moc
            cpu = mo.Properties("ProcessorId").Value.ToString
            Exit For
        Next
        cpu &= "戱锕"
        result = cpu.Replace("戱", "").Replace("锕", "") & sm & hdId
        ' A fixed suffix is appended before hashing.
        cpu = Get_MD5(result & "*_*")
        Return cpu
    End Function
    Public Function IDEHard() As String ' 获取hard序列号
        Dim strHDID As String = ""
        Dim objMC As System.Management.ManagementClass
        objMC = New System.Management.ManagementClass("Win32_DiskDrive")
        Dim moc As System.Management.ManagementObjectCollection
        moc = objMC.GetInstances()
        Dim mo As System.Management.ManagementObject
        ' Only the first disk drive is read, and an empty string results if there is none.
        For Each mo In moc
            strHDID = mo.Properties("PNPDeviceID").Value & "," & mo.Properties("Signature").Value
            Exit For
        Next
        Return strHDID
    End Function
    ''' <summary>
    ''' 判别当前系统
    ''' </summary>
    ''' <returns></returns>
    Public Function getOsName() As ModuFuns.WinOS
        Dim Systems As String = My.Computer.Info.OSFullName.ToLower
        ' Unlike ModuFuns.getOsName, Vista maps to Win2008, and any name containing "7" or "8"
        ' matches after the server checks.
        If Systems.IndexOf("xp") >= 0 Then
            Return ModuFuns.WinOS.WinXp
        ElseIf Systems.IndexOf("2003") >= 0 Then
            Return ModuFuns.WinOS.Win2003
        ElseIf Systems.IndexOf("vista") >= 0 Then
            Return ModuFuns.WinOS.Win2008
        ElseIf Systems.IndexOf("2008") >= 0 Then
            Return ModuFuns.WinOS.Win2008
        ElseIf Systems.IndexOf("7") >= 0 Then
            Return ModuFuns.WinOS.Win7
        ElseIf Systems.IndexOf("8") >= 0 Then
            Return ModuFuns.WinOS.Win8
        Else
            Return ModuFuns.WinOS.Win7
        End If
    End Function
#Region "获取注册码,true全版本，false限制版"
    Public Function get輚(ByVal appName As String) As String  '获取注册码,true全版本，false限制版
        Dim obj32 As String = ("what can 我 do for yoU".Substring(20, 1).ToString.ToLower & "真是见鬼了").Replace("真是见鬼了", "").ToString
        obj32 = Chr(Asc(obj32) + 360 / 110 + Asc(UCase("c好c")) - Asc("A") - Val("混浊的"))
        Dim sReg As String = obj32
        Dim appRegInf32 As String = 1987 & "靼"
        Dim nu As Short = Val("鬼晓得") + 7891
        Dim rss As String = "雼" & Get_MD5(Cup & "*_" & appName)

        Dim regInf As String = GetReg_Current_User(appName, "regcode", "").ToString.ToUpper
        ' Get_MD5 yields uppercase hex, so the stored code is uppercased before comparing. A match
        ' returns the code, and anything else returns an empty string.
        If regInf = rss.Replace("雼", "") Then
            Return regInf
        Else
            Return ""
        End If
    End Function

#End Region
End Module
