/*
 * Portrait is zero, so an unset value reads as Portrait.
 */
namespace Logging{public
enum PageOrientation{
Portrait=0,
Landscape=1,
Auto=2,
}
}
