' Extends the question contract with answer-list access: the answer count, randomization and
' advanced-points flags, bullet labels, reordering by index, and the underlying
' MultiChoiceQuestion.
Imports System.Runtime.CompilerServices
Public Interface ITTMultiChoiceQuestion
    Inherits ITTQuestion

    ReadOnly Property AnswerCount As Integer
    ReadOnly Property IsRandomized As Boolean
    ReadOnly Property HasAdvancedPoints As Boolean
    ReadOnly Property MultichoiceBase As MultiChoiceQuestion

    Function GetBullet(oAnswer As TTAnswer) As String
    Sub MoveAnswer(oldIndex As Integer, newIndex As Integer)


End Interface
