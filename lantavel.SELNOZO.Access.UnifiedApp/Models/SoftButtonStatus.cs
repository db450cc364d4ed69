/*
 * Plain data holder for the soft button's position, offsets, original and former coordinates, and
 * visibility, with no change notifications and no logic.
 */
namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    public class SoftButtonStatus
    {
        public float X { get; set; }
        public float Y { get; set; }
        public float DX { get; set; }
        public float DY { get; set; }
        public float OriginalX { get; set; }
        public float OriginalY { get; set; }
        public int FormerX { get; set; }
        public int FormerY { get; set; }
        public bool Visibility { get; set; }
        public SoftButtonStatus() { }
    }
}
