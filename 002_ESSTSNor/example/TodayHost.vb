' Does the Today screen's part for one item: creates ESSNor and shows it in a window the size of
' a Today item, captioned with the name from its TodayScreenItemAttribute.
Module TodayHost
    Sub Main()
        Dim item As New ESSTSNor.ESSNor()
        Dim itemAttribute As ESSWTS.TodayScreenItemAttribute = _
            Attribute.GetCustomAttribute(GetType(ESSTSNor.ESSNor), GetType(ESSWTS.TodayScreenItemAttribute))
        Dim screen As New Form()
        screen.Text = itemAttribute.Name
        screen.ClientSize = item.Size
        screen.Controls.Add(item)
        Application.Run(screen)
    End Sub
End Module
