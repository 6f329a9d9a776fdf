' Lets the user edit a CPU affinity bitmask as a checked list. The constructor turns the given
' mask into one checkbox per bit, lowest bit first as CPU1, then pads the list up to the processor
' count. OK rebuilds the mask from the checked items, so ReturnValue can be read after the dialog
' closes.
Option Compare Text

Public Class AffinityMask
    Private m_retValue As IntPtr
    Public Sub New(ByVal v_Value As IntPtr)
        MyBase.New()
        InitializeComponent()
        Dim nCPU As Integer
        nCPU = Environment.ProcessorCount
        m_retValue = v_Value
        Dim myString As String = Convert.ToString(m_retValue.ToInt32, 2)
        CheckedCPU.Items.Clear()
        Dim chars As Char() = myString.ToCharArray
        ' Walks the binary string from its last char, the lowest bit, so a mask of 5 ("101")
        ' checks CPU1 and CPU3 and leaves CPU2 unchecked.
        For c As Integer = chars.Length - 1 To 0 Step -1
            CheckedCPU.Items.Add("CPU" & (chars.Length - c), chars(c) = "1")
        Next
        For i As Integer = CheckedCPU.Items.Count + 1 To nCPU
            CheckedCPU.Items.Add("CPU" & i, False)
        Next
    End Sub
    Public Function ReturnValue() As IntPtr
        Return m_retValue
    End Function

    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOk.Click
        Dim l_retStr As String
        l_retStr = New String("0".ToCharArray()(0), 32)
        For Each el As Integer In CheckedCPU.CheckedIndices
            ' Item index 0 maps to string position 31, the rightmost char, so checked CPU1 and
            ' CPU3 give ...0101, read back in base 2 as 5.
            el = 31 - el
            Dim tmp As String = ""
            If el > 0 Then
                tmp += l_retStr.Substring(0, el)
            End If
            tmp += "1"
            If el < l_retStr.Length Then
                tmp += l_retStr.Substring(el + 1)
            End If
            l_retStr = tmp
        Next
        m_retValue = New IntPtr(Convert.ToInt32(l_retStr, 2))
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub cmdKO_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKO.Click
        Me.DialogResult = DialogResult.Cancel
    End Sub
End Class
