/*
 * Lists seat data result layouts: one line, two lines, or many lines.
 */
namespace lantavel.SELNOZO.Access.UnifiedApp.Services
{
    public enum SeatDataResultFormat
    {
        SingleLine = 0,
        TwoLines = 1,
        MultiLine = 2
    }
}
