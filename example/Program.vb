Imports VSDCommon
Imports VSDDataLayer

' A caller of the data layer: runs the job named by the first argument with the rest as its
' arguments and prints the reply. A Byte() argument given as @file is that file, zipped;
' a reply of bytes is unzipped.
Module Program

    Function Main(ByVal args As String()) As Integer
        If args.Length = 0 Then
            Console.Error.WriteLine("usage: VSDExample Job [argument ...]   e.g. GetVersion, GetUserID Admin 1234")
            Return 2
        End If

        Dim loDL As New DLGarment
        Dim loMethod = GetType(DLGarment).GetMethod(args(0))
        If loMethod Is Nothing Then
            Console.Error.WriteLine("No job " & args(0))
            Return 2
        End If
        Dim loParams = loMethod.GetParameters()
        Dim laArgs(args.Length - 2) As Object
        For i As Integer = 1 To args.Length - 1
            laArgs(i - 1) = args(i)
            If i - 1 < loParams.Length AndAlso loParams(i - 1).ParameterType.Name.StartsWith("Byte[]") AndAlso args(i).StartsWith("@") Then
                Dim abData As Byte() = Nothing
                Dim lsRet As String = VSDShared.ReadAndZip(args(i).Substring(1), abData)
                If lsRet <> "OK" Then
                    Console.Error.WriteLine(lsRet)
                    Return 1
                End If
                laArgs(i - 1) = abData
            End If
        Next

        Dim loReply As Object = CallByName(loDL, args(0), CallType.Method, laArgs)
        If TypeOf loReply Is Byte() Then
            Dim lsText As String = Nothing
            VSDShared.Unzip(CType(loReply, Byte()), lsText, VSDShared.EncodingVals.ANSI)
            loReply = lsText
        End If
        Console.WriteLine(loReply)
        Return 0
    End Function

End Module
