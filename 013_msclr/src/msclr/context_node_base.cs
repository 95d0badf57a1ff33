namespace msclr
{
    namespace interop
    {
		
		//////////////////////////////////////////////////////////////////////////
	// context_node_base 
	// The basic node in the marshal_context. Explicit implementation detail.
	//
	// For Internal Use Only.
	//
	internal class context_node_base {

		/// <summary>
		/// Empty. Derived nodes take their resources in their own constructors and release them in
		/// Dispose.
		/// </summary>
		public context_node_base ( )
		{
		}
		// Utility variable used to determine whether finalize is required.
		// Alternate versions of marshalling context use it to disable finalize sequence.
		public static bool _Needs_Context = true;
	};
    }
}
