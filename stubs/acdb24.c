/* Stand-in for AutoCAD's acdb24.dll: the one native call the plug-in makes. The ads name holds the ObjectId's value. */
#include <stdint.h>

int acdbGetAdsName(int64_t adsName[2], int64_t objectId)
{
    adsName[0] = objectId;
    adsName[1] = 0;
    return 0;
}
