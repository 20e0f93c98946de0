/*
 * Identifies one Wiegand line: In is zero, then Out1 through Out16 take one to sixteen.
 */
namespace TorriBex.Wiegand {
    public enum WiegandLineID {
        In,
        Out1,
        Out2,
        Out3,
        Out4,
        Out5,
        Out6,
        Out7,
        Out8,
        Out9,
        Out10,
        Out11,
        Out12,
        Out13,
        Out14,
        Out15,
        Out16
    }
}
