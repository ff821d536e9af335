/*
 * Two marker sizes, Tiny (0) and Mid (1).
 */
namespace ValraRen.Model;

public enum eMarkerSize
{
    Tiny,
    Mid,
}
