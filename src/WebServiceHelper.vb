' Chooses the Exchange Web Services request version for an Independentsoft.Exchange service. A
' configured INI_FixExchangeVersion above -1 is returned straight away. Otherwise a FindFolder
' call on the message folder root supplies ServerVersionInfo, whose major, minor and major build
' numbers are mapped to a RequestServerVersion. For major versions 1 to 13 it also sets two shared
' gSettings flags, and errors during the mapping fall back to Exchange2010_SP2.
Imports EAGetMail

Imports Independentsoft.Exchange

Public Class WebServiceHelper

  ''' <summary>
  ''' Both arguments are used without a Nothing check. The FindFolder call is outside any Try, so
  ''' its exceptions reach the caller.
  ''' </summary>
  Public Shared Function HandleExchangeVersion(service As Independentsoft.Exchange.Service, Logger As ILog) As Independentsoft.Exchange.RequestServerVersion
    Logger.Verbose("Getting Server-Version")
    ' Kept only when the major version is 15 and the minor version is negative, the one path no
    ' branch assigns.
    Dim result As RequestServerVersion = RequestServerVersion.Exchange2007_SP1
    Dim exchangeMajorVersion As Integer
    Dim exchangeMinorVersion As Integer
    Dim exchangeMajorBuildNumber As Integer
    Dim exchangeMinorBuildNumber As Integer


    ' Any value of -1 or less means no override; an override skips the server query entirely.
    If INI_FixExchangeVersion > -1 Then
      result = RequestServerVersion.Exchange2010_SP2
      result = INI_FixExchangeVersion

      If DebugMode Then
        Logger.Verbose($"FixExchangeVersion: {INI_FixExchangeVersion} - {result}")
      End If

      Return result
    End If

    If DebugMode Then
      Logger.Verbose($"Get restriction for Server-Version")
    End If
    Dim folderClassEqualTo As New IsEqualTo(FolderPropertyPath.FolderClass, FolderClass.MailFolder)

    If DebugMode Then
      Logger.Verbose($"Get restriction for Server-Version 1")
    End If

    Dim responseFolder As Independentsoft.Exchange.FindFolderResponse = Nothing

    ' Only the response's ServerVersionInfo is used; the found folders themselves are ignored.
    responseFolder = service.FindFolder(Independentsoft.Exchange.StandardFolder.Msgfolderroot, folderClassEqualTo)

    If DebugMode Then
      Logger.Verbose($"Get restriction for Server-Version 2")
    End If


    ' With no response all four numbers stay 0, which the Case 0 branch maps to Exchange2010_SP2.
    If responseFolder IsNot Nothing Then
      If DebugMode Then
        Logger.Verbose($"Get restriction for Server-Version 3")
      End If
      exchangeMajorVersion = responseFolder.ServerVersionInfo.MajorVersion
      exchangeMinorVersion = responseFolder.ServerVersionInfo.MinorVersion
      exchangeMajorBuildNumber = responseFolder.ServerVersionInfo.MajorBuildNumber
      exchangeMinorBuildNumber = responseFolder.ServerVersionInfo.MinorBuildNumber

      If DebugMode Then
        Logger.Verbose($"InitSession2010 - Major: {exchangeMajorVersion} Minor: {exchangeMinorVersion} MajorBuild: {exchangeMajorBuildNumber} MinorBuild {exchangeMinorBuildNumber}")
      End If
    End If
    If DebugMode Then
      Logger.Verbose($"Get restriction for Server-Version 4")
    End If


    ' Logged on every call, unlike the DebugMode-only messages.
    Logger.Verbose("ExchangeVersionMajor: " & exchangeMajorVersion & " ExchangeVersionMinor: " & exchangeMinorVersion)

    Try

      Select Case exchangeMajorVersion
        Case 0
          If DebugMode Then
            Log.Info($"HandleExchangeVersion 0")
          End If
          result = RequestServerVersion.Exchange2010_SP2
        ' Example: major 8 gives Exchange2007_SP1 and sets both forwarding flags to True; nothing
        ' here sets them back to False for later calls.
        Case 1 To 13
          If DebugMode Then
            Log.Info($"HandleExchangeVersion 1 to 13")
          End If
          result = RequestServerVersion.Exchange2007_SP1
          gSettings.GlobalSettings.ForwardOverADOnly = True
          gSettings.GlobalSettings.DeleteADForwardingToo = True
        Case 14
          If DebugMode Then
            Log.Info($"HandleExchangeVersion 14")
          End If
          Try
            ' Minor 0 gives Exchange2010, 1 gives SP1, and 2 or any other value gives SP2.
            Select Case exchangeMinorVersion
              Case 0
                If DebugMode Then
                  Log.Info($"HandleExchangeVersion 14-0")
                End If
                result = RequestServerVersion.Exchange2010
              Case 1
                If DebugMode Then
                  Log.Info($"HandleExchangeVersion 14-1")
                End If
                result = RequestServerVersion.Exchange2010_SP1
              Case 2
                If DebugMode Then
                  Log.Info($"HandleExchangeVersion 14-2")
                End If
                result = RequestServerVersion.Exchange2010_SP2
              Case Else
                If DebugMode Then
                  Log.Info($"HandleExchangeVersion 14-ELSE")
                End If
                result = RequestServerVersion.Exchange2010_SP2
            End Select
          Catch ex As Exception
            If DebugMode Then
              Log.Info($"ERROR HandleExchangeVersion 14 ex:{ex.Message}")
            End If
            result = RequestServerVersion.Exchange2010_SP2
          End Try

        Case 15
          Select Case exchangeMinorVersion
            Case 0
              ' Example: 15.0 with build 847 or higher gives Exchange2013_SP1, while build 775
              ' gives Exchange2013.
              If exchangeMajorBuildNumber >= 847 Then
                If DebugMode Then
                  Log.Info($"HandleExchangeVersion 15.0 >= 847: {exchangeMajorBuildNumber}")
                End If
                result = RequestServerVersion.Exchange2013_SP1
              Else
                If DebugMode Then
                  Log.Info($"HandleExchangeVersion 15.0 else: {exchangeMajorBuildNumber}")
                End If
                result = RequestServerVersion.Exchange2013
              End If
            ' Any positive minor, such as 15.1 or 15.2, gives Exchange2016.
            Case Is > 0
              If DebugMode Then
                Log.Info($"HandleExchangeVersion 15.1")
              End If
              result = RequestServerVersion.Exchange2016
          End Select
        ' Reached for a major above 15 or below 0; for example, 16 gives Exchange2013.
        Case Else
          ' default Exchange2013 seems to be fine for 2016 versions to,
          ' otherwise we get an error loading the session.
          If DebugMode Then
            Log.Info($"HandleExchangeVersion ELSE")
          End If
          result = RequestServerVersion.Exchange2013
      End Select
    Catch ex As Exception
      If DebugMode Then
        Log.Info($"ERROR HandleExchangeVersion ex:{ex.Message}")
      End If

      result = RequestServerVersion.Exchange2010_SP2
    End Try

    ' Repeats the override check at the end, replacing the mapped version when the value is above
    ' -1; any exception here yields Exchange2010_SP2.
    Try
      If INI_FixExchangeVersion > -1 Then
        If DebugMode Then
          Log.Info($"ServerVersion: {result}")
        End If

        result = INI_FixExchangeVersion

        If DebugMode Then
          Log.Info($"Fixed to: {result}")
        End If

      End If
    Catch ex As Exception
      result = RequestServerVersion.Exchange2010_SP2
      If DebugMode Then
        Log.Info($"ERROR in RequestServerVersion - Fixed to: {result}")
      End If

    End Try

    Return result
  End Function


End Class
