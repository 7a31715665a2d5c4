# Sample model for the CAD host stand-in: a frame with a subassembly, a part used twice and a sheet-metal part.
ProjectInformation.Document Number=ASM-1000
ProjectInformation.Revision=B
SummaryInformation.Title=Frame
Occurrence=hinge.asm
Occurrence=bolt.par
Occurrence=cover.psm
