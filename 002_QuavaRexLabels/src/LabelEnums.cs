/*
 * Two enumerations: the symbol types a label can encode, and label source kinds.
 */
namespace QuavaRex.Labels;

public enum LabelSymbol{QR,Code128,Code39,Ean13,DataMatrix}

public enum LabelSourceKind{Free,Drillholes,Samples};
