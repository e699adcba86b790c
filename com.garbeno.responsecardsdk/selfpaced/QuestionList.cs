namespace com.garbeno.responsecardsdk.selfpaced
{
	/// <summary>
	/// Provides a list of Questions and a description for all the questions.
	/// This can be passed to the member function of a question list. It tells
	/// the Response Card SDK to display the description/synopsis and how
	/// many questions are to be asked. The Provided questions can have custom
	/// description per questions and they may also contain the question type.
	/// There are three question types. True/False, Choose A.B.C.D ect, and an
	/// Essay Question type.
	/// </summary>
	public interface QuestionList
	{
		/// <summary>
		/// Gets a list of questions asked during a Self Paced Session
		/// </summary>
		/// <returns>List of questions</returns>
		java.util.List getQuestions();

		/// <summary>
		/// Returns the description of the synopsis of the question list.
		/// </summary>
		/// <returns>Description of the Self Paced Session</returns>
		string getDescription();
	}
}
