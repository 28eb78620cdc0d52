namespace EvriRen
{
	/// <summary>
	/// Icon code of a tolerance result in the settings: tick, cross or almost; Skipped draws no icon.
	/// </summary>
	enum Rows
	{
		Skipped = -1,
		In = 0,
		Out = 1,
		Close = 2
	}
}
