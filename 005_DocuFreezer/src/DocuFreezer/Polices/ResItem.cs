namespace DocuFreezer
{
    /// <summary>
    /// One notice of a notice window (EffectUtils shows it): its text and the control that goes
    /// with it (e.g. the "Remove converted items" check box).
    /// </summary>
    public class ResItem
    {
        public object Source;
        public string Text = "";
        public object Child;

        public ResItem(object source)
        {
            Source = source;
        }
    }
}
