-- Makes the next transfer ID at least @MinNextAcisCTransferID (after transfers of an older site were written).
UPDATE AcisCTransferVars SET NextAcisCTransferID = MAX(NextAcisCTransferID, @MinNextAcisCTransferID) WHERE ID = 1;
