/// <summary>
/// Support job kind: Support, the zero default, or Modification.
/// </summary>
public enum eSupportType
{
	Support = 0,
	Modification = 1
}
