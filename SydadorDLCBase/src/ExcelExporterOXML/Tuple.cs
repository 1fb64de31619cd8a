/*
 * Immutable pair whose two values are set once in the constructor; it adds no equality or hashing
 * members.
 */
namespace Sydador.DLC.Base.ExcelExporterOXML
{
	public class Tuple<T1, T2>
	{
		private readonly T1 m_Item1;

		public T1 Item1
		{
			get { return m_Item1; }
		}

		private readonly T2 m_Item2;

		public T2 Item2
		{
			get { return m_Item2; }
		}

		public Tuple(T1 item1, T2 item2)
		{
			m_Item1 = item1;
			m_Item2 = item2;
		}
	}
}
