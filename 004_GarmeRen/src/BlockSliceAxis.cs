namespace GarmeRen;

// One member per axis across which a block model is sliced. Callers that use other spellings are pointed at
// these members: West -> X, South -> Y, Level -> Z.
public enum BlockSliceAxis
{
    X = 0,
    Y = 1,
    Z = 2,
}
