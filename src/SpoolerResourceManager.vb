Friend NotInheritable Class SpoolerResourceManager

    Shared myCount As Int32 = 0

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Each call with a name hands out the next number from a shared counter, starting at 0. A null
    ''' name returns Nothing and uses up no number.
    ''' </summary>
    Friend Shared Function GetResourceManager(ByVal aName As String) As SpoolerResource
        If aName Is Nothing Then
            If TraceWrapper.DoTrace(System.Diagnostics.TraceLevel.Error) Then
                'Generate a stack trace showing where the code is being run from
                Dim st As StackTrace = New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                'Trace the program information together with the stack info
                TraceWrapper.TracePrintCom("No name for the spooler resource manager.", TraceLevel.Error, sf.GetMethod.Name)
            End If
            Return Nothing
        End If
        Dim aMan As SpoolerResource = New SpoolerResource(aName, myCount)
        myCount += 1
        Return aMan
    End Function

End Class
