Partial Public Class Settings
    Inherits System.Windows.Forms.Form

    Dim aeq As String
    Dim aeq2 As String
    Dim aer As Integer

    Private Sub PickHighlightColor(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If (e.Button = Windows.Forms.MouseButtons.Left) Then
            If Me.__n1246ef055d9bf4ab1c844b12().Text = au.aja("", 5) Then
                Me.__n1246ef055d9bf4ab1c844b12().Text = au.aja("", 6)
                q.im = aeq
                Me.__n526f1cb6170704566e25d4b8().BackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.__na803f6a238f4e5acb9bf65aa().FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.__n2934126c6c7a1a07109834c3().FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.__na220a6b39988b396b79fad24().FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.__n526f1cb6170704566e25d4b8().FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.__ne1cdc0427e0fca39c9abccea().FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.__n82302be5e0691304ab379e59().FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.__nff37f25a0767ff8962505dbd().FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.__n8ce6117f0cfdea91c5b6c71f().FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.__n22833b59e340873f1f0bc196().FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.__n21dee87225390ff589207f70().FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.__nbb3eb6b1b5ee344b44e79dbe().FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.__n9160680b3292e0b4af02268c().FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.__na803f6a238f4e5acb9bf65aa().FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.__n2934126c6c7a1a07109834c3().FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.__na220a6b39988b396b79fad24().FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.__n526f1cb6170704566e25d4b8().FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.__ne1cdc0427e0fca39c9abccea().FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.__n82302be5e0691304ab379e59().FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.__nff37f25a0767ff8962505dbd().FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.__n8ce6117f0cfdea91c5b6c71f().FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.__n22833b59e340873f1f0bc196().FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.__n21dee87225390ff589207f70().FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.__nbb3eb6b1b5ee344b44e79dbe().FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.__n9160680b3292e0b4af02268c().FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(aeq)
                Me.__n1246ef055d9bf4ab1c844b12().BackColor = Drawing.ColorTranslator.FromHtml(aeq)
            Else
                Me.__n1246ef055d9bf4ab1c844b12().FlatAppearance.BorderColor = Drawing.ColorTranslator.FromHtml(q.im)
                Using dialog = New ColorDialog()
                    dialog.Color = Drawing.ColorTranslator.FromHtml(q.im)
                    If Not (dialog.ShowDialog() <> Windows.Forms.DialogResult.OK) Then
                        aeq = q.im
                        Dim chosen As System.Drawing.Color = dialog.Color
                        q.im = CStr(chosen.ToArgb())
                        Me.__n526f1cb6170704566e25d4b8().BackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.__na803f6a238f4e5acb9bf65aa().FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.__n2934126c6c7a1a07109834c3().FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.__na220a6b39988b396b79fad24().FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.__n526f1cb6170704566e25d4b8().FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.__ne1cdc0427e0fca39c9abccea().FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.__n82302be5e0691304ab379e59().FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.__nff37f25a0767ff8962505dbd().FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.__n8ce6117f0cfdea91c5b6c71f().FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.__n22833b59e340873f1f0bc196().FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.__n21dee87225390ff589207f70().FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.__nbb3eb6b1b5ee344b44e79dbe().FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.__n9160680b3292e0b4af02268c().FlatAppearance.MouseOverBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.__na803f6a238f4e5acb9bf65aa().FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.__n2934126c6c7a1a07109834c3().FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.__na220a6b39988b396b79fad24().FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.__n526f1cb6170704566e25d4b8().FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.__ne1cdc0427e0fca39c9abccea().FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.__n82302be5e0691304ab379e59().FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.__nff37f25a0767ff8962505dbd().FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.__n8ce6117f0cfdea91c5b6c71f().FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.__n22833b59e340873f1f0bc196().FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.__n21dee87225390ff589207f70().FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.__nbb3eb6b1b5ee344b44e79dbe().FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.__n9160680b3292e0b4af02268c().FlatAppearance.MouseDownBackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        Me.__n1246ef055d9bf4ab1c844b12().BackColor = Drawing.ColorTranslator.FromHtml(q.im)
                        aer = 5
                    End If
                End Using
            End If
        ElseIf (e.Button = Windows.Forms.MouseButtons.Right And aer = 5) Then
            Me.__n1246ef055d9bf4ab1c844b12().Text = au.aja("", 7)
            aer = 0
        End If
    End Sub

    Private Sub PickBackgroundColor(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If (e.Button = Windows.Forms.MouseButtons.Left) Then
            If Me.__nb5fdde87a1d6c03ded5f13b9().Text = au.aja("", 3) Then
                Me.__nb5fdde87a1d6c03ded5f13b9().Text = au.aja("", 2)
                q.ip = aeq2
                Me.__nd372dfb260311b6b19c23353().BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.__n2928dd2145a722998288bb6c().BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.__n803329c08b4b35e27994f311().BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.__na9797c2dfe7366b28f4b1aa4().BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.__n5fc62c0394f98c85c5667579().BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.__nd0608e1fc39e7aa1cb52e8ff().BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.__n639cf11ab1789552fb7a712b().BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.__ne6ebae0f3bf1928a98088c6d().BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.__n6535f70af26267255c47d349().BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.__nab490ab81dd883cdc5295c96().BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.__n4a3df829d5a4f801633ff26b().BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.__n506c055879ed12e1f10c3489().BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.__ne7e4ce67abb3e61fe432ca7b().BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.__n56031c4b4087dab978254e97().BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.__nb680de213306d5db1477fee1().BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.__nc46314a0a7a6f628506f6d86().BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.__naedfba34553e64a42e9543d1().BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.__n9e125a1eb9536b3ced6edba1().BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.__ndb4257d2f1e8c39d10bad122().BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.__n0fa58377a3baed4efad3469e().BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.__naa61f70167271d158c96e048().BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.__n8ea4971dbf9199207935500b().BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.__nb5fdde87a1d6c03ded5f13b9().BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
                Me.__n8bf17418c2f35df4ff95685f().BackColor = Drawing.ColorTranslator.FromHtml(aeq2)
            Else
                Me.__nb5fdde87a1d6c03ded5f13b9().FlatAppearance.BorderColor = Drawing.ColorTranslator.FromHtml(q.ip)
                Using dialog = New ColorDialog()
                    dialog.Color = Drawing.ColorTranslator.FromHtml(q.ip)
                    If Not (dialog.ShowDialog() <> Windows.Forms.DialogResult.OK) Then
                        aeq2 = q.ip
                        Dim chosen As System.Drawing.Color = dialog.Color
                        q.ip = CStr(chosen.ToArgb())
                        Me.__nd372dfb260311b6b19c23353().BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.__n2928dd2145a722998288bb6c().BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.__n803329c08b4b35e27994f311().BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.__na9797c2dfe7366b28f4b1aa4().BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.__n5fc62c0394f98c85c5667579().BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.__nd0608e1fc39e7aa1cb52e8ff().BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.__n639cf11ab1789552fb7a712b().BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.__ne6ebae0f3bf1928a98088c6d().BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.__n6535f70af26267255c47d349().BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.__nab490ab81dd883cdc5295c96().BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.__n4a3df829d5a4f801633ff26b().BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.__n506c055879ed12e1f10c3489().BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.__ne7e4ce67abb3e61fe432ca7b().BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.__n56031c4b4087dab978254e97().BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.__nb680de213306d5db1477fee1().BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.__nc46314a0a7a6f628506f6d86().BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.__naedfba34553e64a42e9543d1().BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.__n9e125a1eb9536b3ced6edba1().BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.__ndb4257d2f1e8c39d10bad122().BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.__n0fa58377a3baed4efad3469e().BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.__naa61f70167271d158c96e048().BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.__n8ea4971dbf9199207935500b().BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.__nb5fdde87a1d6c03ded5f13b9().BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        Me.__n8bf17418c2f35df4ff95685f().BackColor = Drawing.ColorTranslator.FromHtml(q.ip)
                        aer = 6
                    End If
                End Using
            End If
        ElseIf (e.Button = Windows.Forms.MouseButtons.Right And aer = 6) Then
            Me.__nb5fdde87a1d6c03ded5f13b9().Text = au.aja("", 4)
            aer = 0
        End If
    End Sub

End Class
