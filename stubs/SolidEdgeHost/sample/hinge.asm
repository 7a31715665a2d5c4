ProjectInformation.Document Number=ASM-1100
ProjectInformation.Revision=A
SummaryInformation.Title=Hinge
Occurrence=bolt.par
Occurrence=bolt.par
