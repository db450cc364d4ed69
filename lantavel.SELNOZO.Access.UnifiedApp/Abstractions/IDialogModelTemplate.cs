namespace lantavel.SELNOZO.Access.UnifiedApp.Abstractions
{
    /// <summary>
    /// Model of a dialog shown by DialogView: title and the two buttons.
    /// </summary>
    public interface IDialogModelTemplate
    {
        bool IsFormVisible { get; }
        string TitleIcon { get; }
        string TitleLabel { get; }
        string NegativeButtonLabel { get; }
        string PositiveButtonLabel { get; }
        bool IsNegativeButtonEnabled { get; }
        bool IsPositiveButtonEnabled { get; }
        bool IsNegativeButtonVisible { get; }
        bool IsPositiveButtonVisible { get; }
    }
}
