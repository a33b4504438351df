// The controls library namespace (SimpleCoversheet.Controls) and the program's own controls
// namespace (SimpleCoverSheet.Controls) are used by files that don't import them.
global using SimpleCoversheet.Controls;
global using SimpleCoverSheet.Controls;
