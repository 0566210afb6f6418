/*
 * Checks a code against the chosen symbology's character rules, then has ZXing's MultiFormatWriter
 * build the symbol's module matrix. Data Matrix output is copied into a matrix one module larger
 * on every side. Argument errors raised by ZXing are rethrown as "InvalidSymbolData", with the
 * original as the inner exception.
 */
namespace QuavaRex.Labels;

/// <summary>
/// Encodes label codes as QR, Code 128, Code 39, EAN-13 or Data Matrix
/// symbols via ZXing.
/// </summary>
public static class LabelCodes
{
    /// <summary>Matrix of square modules. The quiet zone and pixel scaling belong to rendering.</summary>
    public static ZXing.Common.BitMatrix Encode(string code, LabelSymbol symbol)
    {
        // Code 128 and Code 39 get only printable ASCII, space through tilde, so a code holding
        // "é" fails here and the message points to QR.
        if (symbol is LabelSymbol.Code128 or LabelSymbol.Code39 && code.Any(c => c is < ' ' or > '~'))
            throw new ArgumentException("UseQrForUnicode");
        if (symbol == LabelSymbol.Code39 && code.Any(c => !"0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ-. $/+%".Contains(c)))
            throw new ArgumentException("InvalidSymbolData");
        // Only the length is checked here, and the digits themselves are left to the encoder,
        // whose argument errors are rewrapped below.
        if (symbol == LabelSymbol.Ean13 && code.Length != 13)
            throw new ArgumentException("InvalidSymbolData");
        try
        {
            var matrix = new ZXing.MultiFormatWriter().encode(code,
                symbol switch {
                    LabelSymbol.QR => ZXing.BarcodeFormat.QR_CODE,
                    LabelSymbol.Code128 => ZXing.BarcodeFormat.CODE_128,
                    LabelSymbol.Code39 => ZXing.BarcodeFormat.CODE_39,
                    LabelSymbol.Ean13 => ZXing.BarcodeFormat.EAN_13,
                    _ => ZXing.BarcodeFormat.DATA_MATRIX },
                0, 0, new Dictionary<ZXing.EncodeHintType, object>
                {
                    [ZXing.EncodeHintType.MARGIN] = symbol == LabelSymbol.QR ? 4 : 20,
                    [ZXing.EncodeHintType.CHARACTER_SET] = "UTF-8",
                    [ZXing.EncodeHintType.ERROR_CORRECTION] = ZXing.QrCode.Internal.ErrorCorrectionLevel.M
                });
            if (symbol != LabelSymbol.DataMatrix) return matrix;
            // Copying every set module to (x + 1, y + 1) leaves a one-module blank ring, so a 10 ×
            // 10 matrix becomes 12 × 12 with its corner module at (1, 1).
            var padded = new ZXing.Common.BitMatrix(matrix.Width + 2, matrix.Height + 2);
            for (int y = 0; y < matrix.Height; y++)
                for (int x = 0; x < matrix.Width; x++)
                    if (matrix[x, y]) padded[x + 1, y + 1] = true;
            return padded;
        }
        catch (ArgumentException ex) { throw new ArgumentException("InvalidSymbolData", ex); }
    }
}
