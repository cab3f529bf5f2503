' Holds shared, module-level objects that the rest of the program reaches by field name. Each
' field is declared WithEvents and created by its own initializer, so every field starts non-null
' and keeps one instance unless reassigned.
Imports System.Reflection
Imports System.Drawing.Drawing2D
Imports System.Math, System.Data, System.Data.OleDb, System.IO

Partial Friend Module CodeAlg
	''' <summary>
	''' Fields with the Window10 prefix form one group; where a type repeats, as with runPb, runLb
	''' and runM, each field is a separate instance.
	''' </summary>
	Public WithEvents Window10Window10 as runF = new runF 
	Public WithEvents Window10Table10 as runTl = new runTl 
	Public WithEvents Window10List_box10 as runL = new runL 
	Public WithEvents Window10Image10 as runPb = new runPb 
	Public WithEvents Window10Label10 as runLb = new runLb 
	Public WithEvents Window10Image20 as runPb = new runPb 
	Public WithEvents Window10Label20 as runLb = new runLb 
	Public WithEvents Window10Stopwatch10 as runTm = new runTm 
	Public WithEvents Window10Memory10 as runM = new runM 
	Public WithEvents Window10Memory20 as runM = new runM 
	Public WithEvents _Useful_objects0_Useful_objects0 as runF = new runF 
	''' <summary>
	''' Each of these ten PoleznieObj fields is constructed with its own distinct string, the only
	''' thing that differs between their declarations.
	''' </summary>
	Public WithEvents _Useful_objects0_Screen0 as PoleznieObj = new PoleznieObj("_Screen") 
	Public WithEvents _Useful_objects0_Files_and_paths0 as PoleznieObj = new PoleznieObj("_Files and paths") 
	Public WithEvents _Useful_objects0_Interrupts0 as PoleznieObj = new PoleznieObj("_Interrupts") 
	Public WithEvents _Useful_objects0_System0 as PoleznieObj = new PoleznieObj("_System") 
	Public WithEvents _Useful_objects0_Registry0 as PoleznieObj = new PoleznieObj("_Registry") 
	Public WithEvents _Useful_objects0_Call_event0 as PoleznieObj = new PoleznieObj("_Call event") 
	Public WithEvents _Useful_objects0_Text0 as PoleznieObj = new PoleznieObj("_Text") 
	Public WithEvents _Useful_objects0_Show_messange0 as PoleznieObj = new PoleznieObj("_Show messange") 
	Public WithEvents _Useful_objects0_Date0 as PoleznieObj = new PoleznieObj("_Date") 
	Public WithEvents _Useful_objects0_Advanced_tools0 as PoleznieObj = new PoleznieObj("_Advanced tools") 
End Module
