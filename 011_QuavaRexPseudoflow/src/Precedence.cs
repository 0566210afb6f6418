/*
 * Immutable value pair that names a block and its antecedent.
 */
namespace QuavaRex.Pseudoflow;
public readonly record struct Precedence(int Block, int Antecedent);
